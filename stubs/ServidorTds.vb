''' <summary>
''' Stand-in for SQL Server, for the tests and the example only: a small server that speaks the part
''' of TDS 7.4 that System.Data.SqlClient uses here (pre-login without encryption, login, SQL
''' batches, sp_executesql, transactions) on 127.0.0.1, and runs the SQL on a fresh SQLite database.
''' </summary>
Public Module ServidorTds
    ReadOnly colacion() As Byte = {9, 4, &HD0, 0, &H34}
    Dim baseDatos As String

    ''' <summary>ServidorTds [puerto] [archivo.sql ...]: the schema first, then the data.</summary>
    Sub Main(ByVal args() As String)
        Dim puerto As Integer
        If args.Length > 0 AndAlso Integer.TryParse(args(0), puerto) Then args = args.Skip(1).ToArray Else puerto = 1433
        Iniciar(puerto, args)
        Console.WriteLine("Escuchando en 127.0.0.1," & puerto)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Sub Iniciar(ByVal puerto As Integer, ByVal archivos() As String)
        ' Each start makes a new temporary SQLite file, so no data outlives the process, unlike
        ' SQL Server, which keeps its databases between runs.
        baseDatos = "Data Source=" & Path.GetTempFileName
        Using cn = Abrir(), cmd As New SqliteCommand("PRAGMA journal_mode=WAL", cn)
            cmd.ExecuteNonQuery()
            For Each archivo In archivos
                cmd.CommandText = Traducir(File.ReadAllText(archivo))
                cmd.ExecuteNonQuery()
            Next
        End Using
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Hilo(Sub()
                 Do
                     Dim cliente = oyente.AcceptTcpClient
                     Hilo(Sub() Atender(cliente))
                 Loop
             End Sub)
    End Sub

    Sub Hilo(ByVal trabajo As Threading.ThreadStart)
        Dim h As New Threading.Thread(trabajo)
        h.IsBackground = True
        h.Start()
    End Sub

    Function Abrir() As SqliteConnection
        Dim cn As New SqliteConnection(baseDatos)
        cn.Open()
        Return cn
    End Function

    ''' <summary>One session a client connection, with its own SQLite connection.</summary>
    Sub Atender(ByVal cliente As TcpClient)
        Using red = cliente.GetStream, cn = Abrir()
            Do
                Dim tipo As Byte
                Dim datos = Leer(red, tipo)
                If datos Is Nothing Then Exit Do
                Dim rd As New BinaryReader(New MemoryStream(datos))
                If tipo = 1 OrElse tipo = 3 OrElse tipo = 14 Then rd.BaseStream.Position = rd.ReadInt32 ' ALL_HEADERS
                Dim respuesta() As Byte
                Select Case tipo
                    Case &H12 ' pre-login: version, encryption not supported
                        respuesta = New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2}
                    Case &H10 ' login
                        respuesta = Bytes(Token(&HAD, Bytes(CByte(1), New Byte() {&H74, 0, 0, 4}, BTexto("ServidorTds"), New Byte() {11, 0, 0, 0})),
                                          Token(&HE3, Bytes(CByte(4), BTexto("4096"), BTexto("4096"))),
                                          Token(&HE3, Bytes(CByte(7), CByte(5), colacion, CByte(0))), Done(0, 0))
                    Case 1 ' SQL batch
                        respuesta = Ejecutar(cn, Encoding.Unicode.GetString(rd.ReadBytes(datos.Length)), {})
                    Case 3 ' RPC: sp_executesql(sentencia, declaracion, parametros...)
                        rd.ReadBytes(6) ' &HFFFF, the procedure's number and the option flags
                        Dim valores As New List(Of KeyValuePair(Of String, Object))
                        While rd.BaseStream.Position < datos.Length
                            Dim nombre = Encoding.Unicode.GetString(rd.ReadBytes(rd.ReadByte * 2))
                            rd.ReadByte()
                            Dim valor As Object = DBNull.Value
                            If rd.ReadByte = &H26 Then ' INTN
                                rd.ReadByte()
                                Select Case rd.ReadByte
                                    Case 4 : valor = rd.ReadInt32
                                    Case 8 : valor = rd.ReadInt64
                                End Select
                            Else ' NVARCHAR: max length, collation, length or &HFFFF for NULL
                                rd.ReadBytes(7)
                                Dim largo = rd.ReadUInt16
                                If largo <> &HFFFF Then valor = Fecha(Encoding.Unicode.GetString(rd.ReadBytes(largo)))
                            End If
                            valores.Add(New KeyValuePair(Of String, Object)(nombre, valor))
                        End While
                        respuesta = Ejecutar(cn, valores(0).Value, valores.Skip(2))
                    Case 14 ' transaction manager: begin, commit, rollback
                        Dim pedido = rd.ReadUInt16
                        ' Any transaction request other than begin or commit, a savepoint for
                        ' example, is run here as ROLLBACK, where SQL Server would carry out that
                        ' request.
                        respuesta = Ejecutar(cn, If(pedido = 5, "BEGIN", If(pedido = 7, "COMMIT", "ROLLBACK")), {})
                        Dim cambio = If(pedido = 5, Bytes(CByte(8), CByte(8), 1L, CByte(0)), Bytes(CByte(pedido + 2), CByte(0), CByte(8), 1L))
                        If respuesta(0) <> &HAA Then respuesta = Bytes(Token(&HE3, cambio), respuesta)
                    Case Else
                        respuesta = Done(0, 0)
                End Select
                Enviar(red, respuesta)
            Loop
        End Using
    End Sub

    ''' <summary>Runs the SQL and returns its result sets and row count, or its error.</summary>
    Function Ejecutar(ByVal cn As SqliteConnection, ByVal sql As String, ByVal parametros As IEnumerable(Of KeyValuePair(Of String, Object))) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        Try
            Using cmd As New SqliteCommand(Traducir(sql), cn)
                For Each p In parametros
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using rd = cmd.ExecuteReader
                    Do
                        If rd.FieldCount > 0 Then w.Write(Filas(rd))
                    Loop While rd.NextResult
                    w.Write(If(rd.RecordsAffected < 0, Done(0, 0), Done(&H10, rd.RecordsAffected)))
                End Using
            End Using
            Return CType(w.BaseStream, MemoryStream).ToArray
        Catch ex As Exception
            ' Every failure is reported as error 50000, severity 16, with SQLite's message, so
            ' SqlException.Number never carries SQL Server's own numbers, such as 2627 for a
            ' duplicate key.
            Return Bytes(Token(&HAA, Bytes(50000, CByte(1), CByte(16), CUShort(ex.Message.Length), Encoding.Unicode.GetBytes(ex.Message), CByte(0), CByte(0), 1)), Done(2, 0))
        End Try
    End Function

    ''' <summary>A result set: integer columns as bigint, the others as nvarchar.</summary>
    Function Filas(ByVal rd As SqliteDataReader) As Byte()
        Dim lista As New List(Of Object())
        While rd.Read
            Dim fila(rd.FieldCount - 1) As Object
            rd.GetValues(fila)
            lista.Add(fila)
        End While
        Dim w As New BinaryWriter(New MemoryStream)
        w.Write(Bytes(CByte(&H81), CUShort(rd.FieldCount)))
        Dim entero(rd.FieldCount - 1) As Boolean
        For i = 0 To rd.FieldCount - 1
            Dim columna = i
            ' Types come from the values, not the schema: a column is bigint only when there is a
            ' row and every value is an integer or null. An empty result therefore gives nvarchar
            ' for every column, and dates and decimals always arrive as text, where SQL Server
            ' sends each column's declared type.
            entero(i) = lista.Count > 0 AndAlso lista.All(Function(f) IsDBNull(f(columna)) OrElse TypeOf f(columna) Is Long OrElse TypeOf f(columna) Is Integer)
            w.Write(Bytes(0, CUShort(1), If(entero(i), New Byte() {&H26, 8}, Bytes(CByte(&HE7), CUShort(8000), colacion)), BTexto(rd.GetName(i))))
        Next
        For Each fila In lista
            w.Write(CByte(&HD1))
            For i = 0 To fila.Length - 1
                If IsDBNull(fila(i)) Then
                    w.Write(If(entero(i), New Byte() {0}, New Byte() {&HFF, &HFF}))
                ElseIf entero(i) Then
                    w.Write(CByte(8))
                    w.Write(CLng(fila(i)))
                Else
                    Dim texto = Encoding.Unicode.GetBytes(Convert.ToString(fila(i), Globalization.CultureInfo.InvariantCulture))
                    w.Write(CUShort(texto.Length))
                    w.Write(texto)
                End If
            Next
        Next
        w.Write(Done(&H11, lista.Count, &HC1)) ' more results follow; rows of a SELECT
        Return CType(w.BaseStream, MemoryStream).ToArray
    End Function

    ''' <summary>The T-SQL that the project uses, in SQLite's words.</summary>
    Function Traducir(ByVal sql As String) As String
        sql = Regex.Replace(sql, "CONVERT\s*\(\s*VARCHAR\s*\(\s*\d+\s*\)\s*,\s*([\w.]+)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        ' Only these three rewrites are made. Every + outside a string literal becomes ||, so
        ' numeric addition turns into concatenation, unlike in SQL Server.
        Return Regex.Replace(sql, "'(?:[^']|'')*'|\+", Function(m) If(m.Value = "+", "||", m.Value))
    End Function

    ''' <summary>Text in the form dd/mm/yyyy is a date, read as a Spanish-language login reads it.</summary>
    Function Fecha(ByVal texto As String) As String
        Dim d As Date
        ' This applies to every nvarchar parameter, even one bound for a text column, whereas SQL
        ' Server stores the text exactly as sent.
        If Date.TryParseExact(texto, "d/M/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d.ToString("yyyy-MM-dd")
        Return texto
    End Function

    Function Done(ByVal estado As Integer, ByVal filas As Long, Optional ByVal comando As Integer = 0) As Byte()
        Return Bytes(CByte(&HFD), CUShort(estado), CUShort(comando), filas)
    End Function

    Function Token(ByVal tipo As Byte, ByVal cuerpo() As Byte) As Byte()
        Return Bytes(tipo, CUShort(cuerpo.Length), cuerpo)
    End Function

    Function BTexto(ByVal texto As String) As Byte()
        Return Bytes(CByte(texto.Length), Encoding.Unicode.GetBytes(texto))
    End Function

    ''' <summary>The parts in little-endian order, each written by BinaryWriter's overload for its type.</summary>
    Function Bytes(ByVal ParamArray partes() As Object) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        For Each parte In partes
            w.Write(parte)
        Next
        Return CType(w.BaseStream, MemoryStream).ToArray
    End Function

    ''' <summary>One message, joined from its packets; Nothing when the client has gone.</summary>
    Function Leer(ByVal red As Stream, ByRef tipo As Byte) As Byte()
        Dim datos As New MemoryStream, cabecera(7) As Byte
        Do
            If Not Llenar(red, cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not Llenar(red, cuerpo) Then Return Nothing
            datos.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return datos.ToArray
    End Function

    Function Llenar(ByVal red As Stream, ByVal buffer() As Byte) As Boolean
        Dim leidos = 0
        While leidos < buffer.Length
            Dim n = red.Read(buffer, leidos, buffer.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ''' <summary>The reply, cut into packets of at most 4096 bytes, the size given at login.</summary>
    Sub Enviar(ByVal red As Stream, ByVal datos() As Byte)
        Dim enviados = 0
        Do
            Dim n = Math.Min(4088, datos.Length - enviados)
            Dim cabecera() As Byte = {4, If(enviados + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}
            red.Write(cabecera, 0, 8)
            red.Write(datos, enviados, n)
            enviados += n
        Loop While enviados < datos.Length
    End Sub
End Module

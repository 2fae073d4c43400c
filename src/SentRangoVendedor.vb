' Reads sellers and receipt types, and creates, changes, deletes and checks a seller's receipt
' number ranges (RANGOVENDEDOR rows) in SQL Server. The read methods open a connection from ser,
' fill a new DataSet through an adapter and close the connection again. Insertar, Modificar and
' Eliminar run their statement and an audit entry on one command inside one transaction, then
' commit both or roll back and return False. Connection, command, adapter, dataset and transaction
' live in shared fields that every call overwrites, so one instance must not run two calls at
' once.
Imports System.Data
Imports System.Data.SqlClient
Imports BD
Public Class SentRangoVendedor
    Dim sql As String
    ''' <summary>
    ''' ser.Abrir supplies the SqlConnection each method uses; the lookup reads hand it back through
    ''' ser.Cerrar, the other methods call cnn.Close directly.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Supplies fechahora, the timestamp written to FECGRA and to the audit entry, and
    ''' Descripcion_Tabla, which fetches the branch and receipt type descriptions for the audit
    ''' text.
    ''' </summary>
    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Writes one audit movement per successful insert, update or delete, using the caller's
    ''' command so it shares that transaction.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    Dim strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As DateTime
    Dim b As DateTime
    ''' <summary>
    ''' Returns one table with every seller of the company: trailing spaces trimmed from
    ''' NUMVENDEDOR, plus CODVENDEDOR. The Finally closes the connection even when Fill throws, and
    ''' the exception still reaches the caller.
    ''' </summary>
    Function DsRecorrerCodigo(ByVal codigo_empresa As Integer) As DataSet
        cnn = ser.Abrir
        Dim sqlCodigo As String = ""
        sqlCodigo = "SELECT RTRIM(NUMVENDEDOR) AS NUMVENDEDOR, CODVENDEDOR FROM VENDEDOR WHERE CODEMPRESA = " & codigo_empresa & ""
        da = New SqlDataAdapter(sqlCodigo, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Loads a single seller by code together with its branch. SUCURSAL joins branch number and
    ''' description with one space, so "01" and "Central" give "01 Central". Because of the inner
    ''' join, a seller whose branch row is missing returns no rows. A null PUNTOEXPEDISION comes
    ''' back as an empty string.
    ''' </summary>
    Function DsRecorrerDescripcionVendedor(ByVal codigo_de_busqueda As Long, codigo_empresa As Integer) As DataSet

        cnn = ser.Abrir
        Me.sql = "SELECT RTRIM(V.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(V.DESVENDEDOR) AS DESVENDEDOR, RTRIM(RTRIM(S.NUMSUCURSAL)+' ' + RTRIM(S.DESSUCURSAL)) AS SUCURSAL,RTRIM(V.CODVENDEDOR) AS CODVENDEDOR,ISNULL(RTRIM(V.PUNTOEXPEDISION),'') AS PUNTOEXPEDISION FROM VENDEDOR V INNER JOIN SUCURSAL S ON V.CODSUCURSALPERTENECE = S.CODSUCURSAL WHERE V.CODVENDEDOR = " & codigo_de_busqueda & " AND V.CODEMPRESA = " & codigo_empresa & ""

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds

    End Function
    ''' <summary>
    ''' Finds a receipt type by its number text within the company and returns its code and
    ''' description.
    ''' </summary>
    Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As String, ByVal codigo_empresa As Integer) As DataSet
        cnn = ser.Abrir
        Me.sql = "SELECT RTRIM(CODCOMPROBANTE) AS CODCOMPROBANTE, rtrim(DESCOMPROBANTE) as DESCOMPROBANTE  FROM TIPOCOMPROBANTE  WHERE NUMTIPOCOMPRO = @NUMTIPOCOMPRO AND CODEMPRESA = " & codigo_empresa & ""

        da = New SqlDataAdapter(sql, cnn)
        ' If(…, "") turns Nothing into an empty string, so the parameter always carries a value
        ' and a null search simply matches nothing.
        da.SelectCommand.Parameters.AddWithValue("@NUMTIPOCOMPRO", If(codigo_de_busqueda, ""))
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Creates one range row for a seller and receipt type, then audits it. Both happen in one
    ''' transaction, so either both rows exist or neither does.
    ''' </summary>
    Function Insertar(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_VEN As String, ByVal Codigo_Comprobante As Long, ByVal Rango1 As Long, ByVal Rango2 As Long, ByVal ultimonumero As Long, ByVal Codigo_Usuario As Long, ByVal PUNTO As String, ByVal TIMBRADO As String, ByVal FECHAVALIDEZ As String, ByVal FECHAINICIOVALIDEZ As String) As Boolean
        cnn = ser.Abrir
        Dim cms As SqlCommand = cnn.CreateCommand
        ' The transaction name given here must match the one passed to Rollback below.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarDetMon")
        cms.Connection = cnn
        cms.Transaction = myTrans
        Try
            ' FECGRA is filled from sentFuncion.fechahora as a quoted literal. The text fields go
            ' in as parameters so their content is never part of the SQL text.
            Me.sql = "INSERT INTO RANGOVENDEDOR(CODVENDEDOR,CODEMPRESA,CODUSUARIO,CODSUCURSAL,CODCOMPROBANTE, RANGO1, RANGO2, ULTIMO,FECGRA,PUNTOEXPEDISION, NROTIMBRADO, FECHAVALIDEZ, FECHAINICIOVALIDEZ)VALUES ( @CODVENDEDOR, " & Codigo_Empresa & ", " & Codigo_Usuario & ", '" & Codigo_Sucursal & "', " & Codigo_Comprobante & " ," & Rango1 & ", " & Rango2 & "," & ultimonumero & ",'" & sentFuncion.fechahora & "',@PUNTO,@TIMBRADO, @FECHAVALIDEZ, @FECHAINICIOVALIDEZ)"
            cms.CommandText = sql
            cms.Parameters.AddWithValue("@CODVENDEDOR", Codigo_VEN)
            cms.Parameters.AddWithValue("@PUNTO", If(PUNTO, ""))
            cms.Parameters.AddWithValue("@TIMBRADO", If(TIMBRADO, ""))
            cms.Parameters.AddWithValue("@FECHAVALIDEZ", If(FECHAVALIDEZ, ""))
            cms.Parameters.AddWithValue("@FECHAINICIOVALIDEZ", If(FECHAINICIOVALIDEZ, ""))
            cms.ExecuteNonQuery()
            ' The insert's parameters are cleared before the same command is handed to the audit
            ' call, so the audit work runs inside this transaction.
            cms.Parameters.Clear()
            ' The audit detail joins the parts with no spaces. A type "FACTURA" with range 1 to
            ' 500 and last 0 gives "FACTURADesde1HASTA500ULTIMO NRO0". The flags 1,0,0 here follow
            ' a fixed pattern: Modificar passes 0,1,0 and Eliminar passes 0,0,1.
            auditoria.InsertarMovimiento("Rango Vendedor", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Codigo_Sucursal, Codigo_Empresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", Codigo_Comprobante, Codigo_Empresa) & "Desde" & Rango1 & "HASTA" & Rango2 & "ULTIMO NRO" & ultimonumero, "", "", "", "", "", sentFuncion.fechahora, "", "", "", 1, 0, 0, Codigo_Usuario, Codigo_Empresa, cms)
            ' The commit is reached only after both the insert and the audit succeed. An exception
            ' from either goes to the Catch and undoes both.
            myTrans.Commit()
            Return True
        Catch e As Exception
            ' A SqlException from Rollback is swallowed and both paths return False. Any other
            ' exception from Rollback propagates. The Finally closes the connection in every case.
            Try
                myTrans.Rollback("InsertarDetMon")
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the company has any range row for this seller and receipt type. It creates a
    ''' fresh ser before opening the connection.
    ''' </summary>
    Function ExisteDetRec(ByVal Codigo_VEN As Long, ByVal Codigo_Empresa As Long, Codigo_Comprobante As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        ' COUNT is never negative, so the first branch means zero rows. The query always returns
        ' one row with 'True' or 'False': for example, two matching rows give 'True' and the
        ' method returns True.
        Me.sql = "select case " & _
                    "when (SELECT count(*) as cantidad " & _
                                    "FROM RANGOVENDEDOR where codempresa = " & Codigo_Empresa & " and CODVENDEDOR = " & Codigo_VEN & " and CODCOMPROBANTE = " & Codigo_Comprobante & ") <= 0  " & _
                                    "then 'False' " & _
                    "when (SELECT count(*) as cantidad " & _
                                    "FROM RANGOVENDEDOR where codempresa = " & Codigo_Empresa & " and CODVENDEDOR = " & Codigo_VEN & " and CODCOMPROBANTE = " & Codigo_Comprobante & ") > 0  " & _
                                    "then 'True' " & _
                "end as Existe "

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Throw

            Finally
                ' The inner Finally closes the reader and the connection, and the outer one closes
                ' the connection again. Calling Close on a connection that is already closed has
                ' no effect.
                dr.Close()
                cnn.Close()
            End Try

        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every range row that matches the receipt type, seller and company. The branch
    ''' condition sits inside an SQL comment, so Codigo_Sucursal does not filter the delete; it only
    ''' picks the branch description for the audit text.
    ''' </summary>
    Function Eliminar(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_VEN As String, ByVal Codigo_Comprobante As Long, ByVal RANGO1 As Long, ByVal RANGO2 As Long, ByVal ULTIMONUMERO As Long, ByVal CODIGO_USUARIO As Long) As Boolean
        cnn = ser.Abrir
        Dim cms As SqlCommand = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarDetMon")
        cms.Connection = cnn
        cms.Transaction = myTrans
        Try
            Me.sql = "DELETE FROM RANGOVENDEDOR WHERE CODCOMPROBANTE = " & Codigo_Comprobante & " /*AND CODSUCURSAL = " & Codigo_Sucursal & "*/ AND CODVENDEDOR = @CODVENDEDOR AND CODEMPRESA = @CODEMPRESA"
            cms.CommandText = sql
            cms.Parameters.AddWithValue("@CODVENDEDOR", Codigo_VEN)
            cms.Parameters.AddWithValue("@CODEMPRESA", Codigo_Empresa)
            cms.ExecuteNonQuery()
            cms.Parameters.Clear()
            ' RANGO1, RANGO2 and ULTIMONUMERO only shape the audit text here; they play no part in
            ' choosing the rows to delete.
            auditoria.InsertarMovimiento("Rango Vendedor", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Codigo_Sucursal, Codigo_Empresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", Codigo_Comprobante, Codigo_Empresa) & "Desde" & RANGO1 & "HASTA" & RANGO2 & "ULTIMO NRO" & ULTIMONUMERO, "", "", "", "", "", sentFuncion.fechahora, "", "", "", 0, 0, 1, CODIGO_USUARIO, Codigo_Empresa, cms)
            myTrans.Commit()
            Return True
        Catch e As Exception
            Try
                myTrans.Rollback("EliminarDetMon")
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the range, last number, point, stamp and validity dates of every row matching the
    ''' seller, company and receipt type, and resets FECGRA to the current timestamp. The branch is
    ''' not in the WHERE clause and only feeds the audit description.
    ''' </summary>
    Function Modificar(ByVal Codigo_Empresa As Long, ByVal Codigo_VEN As Long, ByVal Codigo_Comprobante As Long, ByVal Rango1 As Long, ByVal Rango2 As Long, ByVal ultimonumero As Long, ByVal Codigo_Usuario As Long, ByVal codigo_sucursal As Long, ByVal PUNTO As String, ByVal TIMBRADO As String, ByVal FECHAVALIDEZ As String, ByVal FECHAINICIOVALIDEZ As String) As Boolean
        cnn = ser.Abrir
        Dim cms As SqlCommand = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarMoneda")
        cms.Connection = cnn
        cms.Transaction = myTrans
        Try
            ' The seller code goes in as a quoted literal, while the company and receipt type go
            ' in as numbers.
            Me.sql = "UPDATE RANGOVENDEDOR SET FECGRA = '" & sentFuncion.fechahora & "', RANGO1 = " & Rango1 & ", RANGO2 = " & Rango2 & ", PUNTOEXPEDISION = @PUNTO,NROTIMBRADO = @TIMBRADO, FECHAVALIDEZ = @FECHAVALIDEZ, ULTIMO = " & ultimonumero & "  , FECHAINICIOVALIDEZ = @FECHAINICIOVALIDEZ WHERE CODVENDEDOR = '" & Codigo_VEN & "' AND CODEMPRESA = " & Codigo_Empresa & " AND CODCOMPROBANTE = " & Codigo_Comprobante & " "
            cms.CommandText = sql
            cms.Parameters.AddWithValue("@PUNTO", If(PUNTO, ""))
            cms.Parameters.AddWithValue("@TIMBRADO", If(TIMBRADO, ""))
            cms.Parameters.AddWithValue("@FECHAVALIDEZ", If(FECHAVALIDEZ, ""))
            cms.Parameters.AddWithValue("@FECHAINICIOVALIDEZ", If(FECHAINICIOVALIDEZ, ""))
            cms.ExecuteNonQuery()
            cms.Parameters.Clear()
            auditoria.InsertarMovimiento("Rango Vendedor", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, Codigo_Empresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", Codigo_Comprobante, Codigo_Empresa) & "Desde" & Rango1 & "HASTA" & Rango2 & "ULTIMO NRO" & ultimonumero, "", "", "", "", "", sentFuncion.fechahora, "", "", "", 0, 1, 0, Codigo_Usuario, Codigo_Empresa, cms)
            myTrans.Commit()
            Return True
        Catch e As Exception
            Try
                myTrans.Rollback("ModificarMoneda")
            Catch ex As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists all ranges of one seller together with the receipt type number and description. The
    ''' comma joins with WHERE conditions drop any range whose receipt type or seller row is
    ''' missing. CONVERT style 103 turns the dates into dd/mm/yyyy text. A null FECHAVALIDEZ stays
    ''' null, while a null FECHAINICIOVALIDEZ becomes an empty string.
    ''' </summary>
    Function CargarDetNumeroRecibo(ByVal Codigo_empresa As Long, ByVal Codigo_VEN As Long) As DataSet
        cnn = ser.Abrir
        Me.sql = "SELECT NR.CODCOMPROBANTE AS CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE, " &
        "NR.RANGO1 AS RANGO1, NR.RANGO2 AS RANGO2, NR.ULTIMO AS ULTIMO," &
        "ISNULL(RTRIM(nR.PUNTOEXPEDISION),'') AS PUNTOEXPEDISION, " &
            "ISNULL(RTRIM(nR.NROTIMBRADO),'') AS NROTIMBRADO, " &
            "CONVERT(VARCHAR(10), NR.FECHAVALIDEZ, 103) AS FECHAVALIDEZ, " &
            "NR.CODSUCURSAL AS CODSUCURSAL, NR.CODVENDEDOR," &
            " ISNULL(CONVERT(VARCHAR(10), NR.FECHAINICIOVALIDEZ, 103),'') AS FECHAINICIOVALIDEZ" &
                     " FROM RANGOVENDEDOR NR, TIPOCOMPROBANTE T, VENDEDOR C" &
                     " WHERE NR.CODVENDEDOR = C.CODVENDEDOR" &
                     " AND NR.CODCOMPROBANTE = T.CODCOMPROBANTE" &
                     " AND  NR.CODEMPRESA = " & Codigo_empresa & _
                     "  AND NR.CODVENDEDOR = " & Codigo_VEN & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            ' On error the message is shown in a dialog instead of being thrown, and the method
            ' still returns ds.
            MsgBox(ex.ToString)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function

End Class

Namespace Global.SentAuditoria
    ''' <summary>
    ''' Writes the audit trail. The row is inserted through the caller's command, so it commits or
    ''' rolls back with the caller's transaction.
    ''' </summary>
    Public Class Auditoria
        Sub InsertarMovimiento(ByVal modulo As String, ByVal descripcion1 As String, ByVal descripcion2 As String, ByVal descripcion3 As String, ByVal descripcion4 As String, ByVal descripcion5 As String, ByVal descripcion6 As String, ByVal descripcion7 As String, ByVal fecha As String, ByVal descripcion8 As String, ByVal descripcion9 As String, ByVal descripcion10 As String, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal cmd As SqlCommand)
            ' The array order is the column order and the parameter order: valores(i) becomes @Pi,
            ' so fecha at index 8 lands in FECHA, between DESCRIPCION7 and DESCRIPCION8, just as
            ' in the column list; moving a value in the array moves it to another column.
            Dim valores() As Object = {modulo, descripcion1, descripcion2, descripcion3, descripcion4, descripcion5, descripcion6, descripcion7, fecha, descripcion8, descripcion9, descripcion10, alta, modificacion, baja, codigo_usuario, codigo_empresa}
            cmd.CommandText = "INSERT INTO AUDITORIA (MODULO, DESCRIPCION1, DESCRIPCION2, DESCRIPCION3, DESCRIPCION4, DESCRIPCION5, DESCRIPCION6, DESCRIPCION7, FECHA, DESCRIPCION8, DESCRIPCION9, DESCRIPCION10, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA) " &
                "VALUES (@P0, @P1, @P2, @P3, @P4, @P5, @P6, @P7, @P8, @P9, @P10, @P11, @P12, @P13, @P14, @P15, @P16)"
            ' The parameters are added to the caller's command and left there with this
            ' CommandText, so a caller that runs another statement through cmd afterwards has to
            ' replace both.
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@P" & i, valores(i))
            Next
            ' This runs on cmd's connection and transaction, and any exception reaches the caller,
            ' which decides whether to roll back.
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace

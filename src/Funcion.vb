Namespace Global.Funcion
    Public Class Funcion
        ''' <summary>
        ''' The current date and time as yyyy-mm-ddThh:mi:ss, which SQL Server reads the same way
        ''' whatever the login's language.
        ''' </summary>
        Function fechahora() As String
            Return Now.ToString("s")
        End Function

        ''' <summary>
        ''' The column campo of the row of tabla whose campoCodigo is codigo in that company, or ''
        ''' when there is none.
        ''' </summary>
        Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Long, ByVal codigo_empresa As Long) As String
            Dim ser As New BD.ABD
            Dim cnn As SqlConnection = ser.Abrir
            Dim cmd As New SqlCommand("SELECT RTRIM(" & campo & ") FROM " & tabla & " WHERE " & campoCodigo & " = @CODIGO AND CODEMPRESA = @CODEMPRESA", cnn)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codigo_empresa)
            Dim valor As Object = cmd.ExecuteScalar
            ser.Cerrar(cnn)
            If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
            Return valor
        End Function
    End Class
End Namespace

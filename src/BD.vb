Namespace Global.BD
    ''' <summary>
    ''' Opens and closes the connections to SQL Server. The connection string is the "BD" entry of
    ''' the calling program's App.config.
    ''' </summary>
    Public Class ABD
        Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace

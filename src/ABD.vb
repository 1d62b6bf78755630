Namespace BD
    ''' <summary>
    ''' Opens and closes the connections to the database named by the connection string "BD" of
    ''' the program's .config file.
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

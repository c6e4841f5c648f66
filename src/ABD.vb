Namespace BD
    ''' <summary>
    ''' Opens connections to the sales database. The connection string is the one named SentVentas
    ''' in the .config file of the program that uses the library.
    ''' </summary>
    Public Class ABD
        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("SentVentas").ConnectionString)
            cnn.Open()
            Return cnn
        End Function
    End Class
End Namespace

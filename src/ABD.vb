Namespace BD
    ' Opens and closes the connections of SentDocumentosEntregados. The connection string is
    ' the calling program's setting: connectionStrings "BD" in its config file.
    Public Class ABD
        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            cnn.Open()
            Return cnn
        End Function
        ' Closing an already closed or never opened connection does nothing.
        Public Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace

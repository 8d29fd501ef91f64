Namespace BD
    Public Class ABD
        ''' <summary>
        ''' Takes the string from the config entry "BD", so that entry must exist; Cerrar closes
        ''' what this opens.
        ''' </summary>
        Public Sub Abrir(ByVal sqlc As SqlClient.SqlConnection)
            sqlc.ConnectionString = Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString
            sqlc.Open()
        End Sub

        Public Sub Cerrar(ByVal sqlc As SqlClient.SqlConnection)
            sqlc.Close()
        End Sub
    End Class
End Namespace

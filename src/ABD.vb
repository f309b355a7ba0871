Namespace Global.BD

    ''' <summary>
    ''' Opens and closes the connections of the data layer with the connection string "Conexion"
    ''' of the calling program's configuration.
    ''' </summary>
    Public Class ABD

        ''' <summary>
        ''' Opens the connection; one that is already open stays as it is.
        ''' </summary>
        Public Sub Abrir(ByVal conexion As SqlClient.SqlConnection)
            If conexion.State = ConnectionState.Open Then Return
            conexion.ConnectionString = ConfigurationManager.ConnectionStrings("Conexion").ConnectionString
            conexion.Open()
        End Sub

        Public Sub Cerrar(ByVal conexion As SqlClient.SqlConnection)
            conexion.Close()
        End Sub

    End Class

End Namespace

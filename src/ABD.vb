Imports System.Configuration
Imports System.Data.SqlClient

Namespace BD
    Public Class ABD
        ''' <summary>
        ''' Loads the Conexion connection string from the app config and opens; close each opened
        ''' connection with Cerrar.
        ''' </summary>
        Public Sub Abrir(ByVal cnn As SqlConnection)
            cnn.ConnectionString = ConfigurationManager.ConnectionStrings("Conexion").ConnectionString
            cnn.Open()
        End Sub

        Public Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace

Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Data-access layer: every class opens its connection through here. The connection string is a
''' setting of the program that uses the libraries, the one named "BD" in its configuration file.
''' </summary>
Public Class ABD

    Private Shared Function CadenaConexion() As String
        Return ConfigurationManager.ConnectionStrings("BD").ConnectionString
    End Function

    ''' <summary>Returns a new open connection.</summary>
    Public Function Abrir() As SqlConnection
        Dim cnn As New SqlConnection(CadenaConexion())
        cnn.Open()
        Return cnn
    End Function

    ''' <summary>Opens the caller's connection; one that is already open is left as it is.</summary>
    Public Sub Abrir(ByRef sqlc As SqlConnection)
        If sqlc Is Nothing Then sqlc = New SqlConnection
        If sqlc.State = ConnectionState.Open Then Return
        If sqlc.State <> ConnectionState.Closed Then sqlc.Close()
        If String.IsNullOrEmpty(sqlc.ConnectionString) Then sqlc.ConnectionString = CadenaConexion()
        sqlc.Open()
    End Sub

    ''' <summary>Closes a connection that is open; a closed one or Nothing is left alone.</summary>
    Public Sub Cerrar(ByRef cnn As SqlConnection)
        If cnn IsNot Nothing AndAlso cnn.State <> ConnectionState.Closed Then cnn.Close()
    End Sub

End Class

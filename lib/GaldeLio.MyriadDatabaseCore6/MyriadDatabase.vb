Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A Myriad 6 database on SQL Server: its settings, station attributes and media.
    ''' </summary>
    Partial Public Class MyriadDatabase
        ''' <summary>The server connection string (no database).</summary>
        Public Property ServerConnectionString As String

        Public Sub New()
            Media = New MyriadMedia(Me)
        End Sub

        ''' <summary>An open connection to this database.</summary>
        Public Async Function GetConnectionAsync() As Task(Of SqlConnection)
            Dim connection As New SqlConnection(New SqlConnectionStringBuilder(ServerConnectionString) With {.InitialCatalog = DatabaseName}.ConnectionString)
            Await connection.OpenAsync()
            Return connection
        End Function
    End Class
End Namespace

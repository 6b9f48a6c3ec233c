Imports System.Data.SqlClient

Namespace GaldeLio.Directory6
    ''' <summary>
    ''' The directory database (SQL Server): its users, and the activity events the programs add
    ''' (table Events).
    ''' </summary>
    Public Class DirectoryDatabase
        ''' <summary>
        ''' This is set by the constructor or by OpenDatabase. Every query opens its own connection
        ''' with it.
        ''' </summary>
        Public Property ConnectionString As String
        ''' <summary>
        ''' LoginContact sets this, and LogoutAsync and CloseDatabaseAsync(True) clear it.
        ''' </summary>
        Public Property CurrentUser As Contact

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Async Function AddEventAsync(item As EventItem) As Task(Of Boolean)
            ' Unlike the other queries, this catches every exception, reports it with silent mode
            ' on, and returns False.
            Try
                Using connection As New SqlConnection(ConnectionString)
                    Await connection.OpenAsync()
                    Using command As New SqlCommand("INSERT INTO Events (ApplicationAreaId, EventId, Notes, ContactReference, EventDateUtc) VALUES (@ApplicationAreaId, @EventId, @Notes, @ContactReference, @EventDateUtc)", connection)
                        command.Parameters.AddWithValue("@ApplicationAreaId", CInt(item.ApplicationAreaId))
                        command.Parameters.AddWithValue("@EventId", CInt(item.EventId))
                        ' Nothing notes are stored as "", since the Notes column is NOT NULL.
                        command.Parameters.AddWithValue("@Notes", If(item.Notes, ""))
                        command.Parameters.AddWithValue("@ContactReference", item.ContactReference)
                        ' The date is stored as given and is not filled in here.
                        command.Parameters.AddWithValue("@EventDateUtc", item.EventDateUtc)
                        Await command.ExecuteNonQueryAsync()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Common6.ReportError("Adding an event to the directory", ex, True)
                Return False
            End Try
        End Function

        ''' <summary>Ends the session; the user is signed out when signOut is set.</summary>
        Public Function CloseDatabaseAsync(signOut As Boolean) As Task
            ' Connections are opened per call, so nothing is closed here; only the user is cleared
            ' when signOut is set.
            If signOut Then CurrentUser = Nothing
            Return Task.CompletedTask
        End Function
    End Class
End Namespace

Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>The media items deleted from a Myriad database (its DeletedMedia table).</summary>
    Public Class MediaSyncDeletedMedia
        Private ReadOnly _Database As MyriadDatabase
        ''' <summary>
        ''' The upper bound of the previous read. It is Nothing until a read completes, so the first
        ''' incremental read returns everything deleted before its bound.
        ''' </summary>
        Private _LastReadUtc As Date?

        Public Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>
        ''' The items deleted before deletedBeforeUtc; with useLastSyncDate only those deleted since
        ''' the previous read.
        ''' </summary>
        Public Async Function GetDeletedItemsAsync(useLastSyncDate As Boolean, deletedBeforeUtc As Date) As Task(Of List(Of MediaItemDeletedInfo))
            Dim result As New List(Of MediaItemDeletedInfo)
            Using connection = Await _Database.GetConnectionAsync(), command = connection.CreateCommand
                command.CommandText = "SELECT MediaId, DeletedDateUtc FROM DeletedMedia WHERE DeletedDateUtc < @DeletedBeforeUtc"
                command.Parameters.AddWithValue("@DeletedBeforeUtc", deletedBeforeUtc)
                ' The windows meet without gap or overlap: a first call bounded at 10:00 and a
                ' second at 11:00 with useLastSyncDate read 10:00 <= deleted < 11:00 the second
                ' time.
                If useLastSyncDate AndAlso _LastReadUtc.HasValue Then
                    command.CommandText &= " AND DeletedDateUtc >= @LastReadUtc"
                    command.Parameters.AddWithValue("@LastReadUtc", _LastReadUtc.Value)
                End If
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ' GroupId is not filled here and stays 0 in every result.
                        result.Add(New MediaItemDeletedInfo With {.MediaId = DatabaseMethods.SafeItem(reader, "MediaId", 0), .DeletedDateUtc = DatabaseMethods.SafeItem(reader, "DeletedDateUtc", Date.MinValue)})
                    End While
                End Using
            End Using
            ' The bound is stored even when useLastSyncDate is False, so a full read also moves
            ' the start of the next incremental window. A query that throws never reaches this
            ' line and leaves the window where it was.
            _LastReadUtc = deletedBeforeUtc
            Return result
        End Function
    End Class
End Namespace

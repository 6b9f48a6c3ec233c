Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A range of media ids that holds items of one type.</summary>
    Partial Public Class MediaRange
        Public Property ItemType As MediaItemTypes
        Public Property StartId As Integer
        Public Property EndId As Integer
    End Class

    Partial Public Class MyriadMedia
        ''' <summary>For each media item type, the range from its lowest to its highest media id (table Media).</summary>
        Public Async Function ReadMediaRangesAsync() As Task(Of List(Of MediaRange))
            Dim result As New List(Of MediaRange)
            Using connection = Await Database.GetConnectionAsync(), command As New SqlClient.SqlCommand("SELECT ItemType, MIN(MediaId) AS StartId, MAX(MediaId) AS EndId FROM Media GROUP BY ItemType", connection)
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        result.Add(New MediaRange With {.ItemType = CType(SafeItem(reader, "ItemType", 0), MediaItemTypes), .StartId = SafeItem(reader, "StartId", 0), .EndId = SafeItem(reader, "EndId", 0)})
                    End While
                End Using
            End Using
            Return result
        End Function
    End Class
End Namespace

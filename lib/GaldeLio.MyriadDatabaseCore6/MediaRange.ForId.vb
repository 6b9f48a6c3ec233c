Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MediaRange
        ''' <summary>Whether the range's items are sweepers.</summary>
        Public Property IsSweeper As Boolean
        ''' <summary>How the range's items are shown; a colour is Nothing where the range sets none.</summary>
        Public Property Settings As New MediaRangeSettings

        Public Class MediaRangeSettings
            Public Property BackColor As Integer?
            Public Property TextColor As Integer?
        End Class
    End Class

    Partial Public Class MyriadMedia
        ''' <summary>The range (of those ReadMediaRangesAsync gives) that holds the media id; Nothing when none does.</summary>
        Public Function ReadMediaRangeForId(mediaId As Integer) As MediaRange
            Using connection = Database.GetConnection(), command As New SqlClient.SqlCommand("SELECT ItemType, MIN(MediaId) AS StartId, MAX(MediaId) AS EndId FROM Media GROUP BY ItemType HAVING MIN(MediaId) <= @MediaId AND MAX(MediaId) >= @MediaId", connection)
                command.Parameters.AddWithValue("@MediaId", mediaId)
                Using reader = command.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    Return New MediaRange With {.ItemType = CType(SafeItem(reader, "ItemType", 0), MediaItemTypes), .StartId = SafeItem(reader, "StartId", 0), .EndId = SafeItem(reader, "EndId", 0)}
                End Using
            End Using
        End Function
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabase
        ''' <summary>Every station attribute of the database (table StationAttributes).</summary>
        Public Async Function ReadAllStationAttributesAsync() As Task(Of List(Of StationAttribute))
            Dim result As New List(Of StationAttribute)
            Using connection = Await GetConnectionAsync()
                Using command As New SqlClient.SqlCommand("SELECT StationId, AttributeNumber, Description FROM StationAttributes ORDER BY StationId, AttributeNumber", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            result.Add(New StationAttribute With {.StationId = DatabaseMethods.SafeItem(reader, "StationId", 0), .AttributeNumber = DatabaseMethods.SafeItem(reader, "AttributeNumber", 0), .Description = DatabaseMethods.SafeItem(reader, "Description", "")})
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function
    End Class
End Namespace

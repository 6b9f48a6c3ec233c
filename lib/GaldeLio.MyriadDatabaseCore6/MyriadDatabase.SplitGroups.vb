Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore6.Splits

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabase
        ''' <summary>The split groups of a station, by id. Nothing when they can't be read.</summary>
        Public Async Function ReadSplitGroupsAsync(stationId As Integer, silentMode As Boolean) As Task(Of List(Of SplitGroup))
            ' Only SqlException is caught and turned into Nothing; any other exception reaches the
            ' caller.
            Try
                Dim result As New List(Of SplitGroup)
                Using connection = Await GetConnectionAsync()
                    Using command As New SqlCommand("SELECT GroupId, Name FROM SplitGroups WHERE StationId = @StationId ORDER BY GroupId", connection)
                        command.Parameters.AddWithValue("@StationId", stationId)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                ' Each row becomes one SplitGroup, with its columns read through
                                ' DatabaseMethods.SafeItem using 0 and an empty string as the
                                ' fallbacks.
                                result.Add(New SplitGroup With {.GroupId = DatabaseMethods.SafeItem(reader, "GroupId", 0), .Name = DatabaseMethods.SafeItem(reader, "Name", "")})
                            End While
                        End Using
                    End Using
                End Using
                ' A station with no groups gives an empty list, so callers can tell "no groups"
                ' from a failed read, which gives Nothing.
                Return result
            Catch ex As SqlException
                ReportError("reading the split groups", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Adds or updates the station's split groups; where the list holds all the station's groups,
        ''' the groups it doesn't hold are removed.
        ''' </summary>
        Public Async Function WriteSplitGroupsAsync(stationId As Integer, groups As List(Of SplitGroup), allGroupsIncluded As Boolean, silentMode As Boolean) As Task(Of Boolean)
            Try
                Using connection = Await GetConnectionAsync()
                    ' The optional delete and every upsert share one transaction. If any statement
                    ' throws before Commit, disposing the uncommitted transaction rolls it back,
                    ' so the old groups are not lost.
                    Using transaction = connection.BeginTransaction()
                        ' When the list is the full set, every row of the station is deleted
                        ' first. Each following UPDATE then matches no row and falls through to
                        ' the INSERT, so groups missing from the list end up removed.
                        If allGroupsIncluded Then
                            Using command As New SqlCommand("DELETE FROM SplitGroups WHERE StationId = @StationId", connection, transaction)
                                command.Parameters.AddWithValue("@StationId", stationId)
                                Await command.ExecuteNonQueryAsync()
                            End Using
                        End If
                        ' A Nothing list counts as empty: with allGroupsIncluded it removes all of
                        ' the station's groups, and without it nothing changes.
                        For Each group In If(groups, New List(Of SplitGroup))
                            ' This is an upsert keyed on station and GroupId. If the list holds
                            ' the same GroupId twice, the later entry's name wins.
                            Using command As New SqlCommand("UPDATE SplitGroups SET Name = @Name WHERE StationId = @StationId AND GroupId = @GroupId; IF @@ROWCOUNT = 0 INSERT INTO SplitGroups (StationId, GroupId, Name) VALUES (@StationId, @GroupId, @Name)", connection, transaction)
                                command.Parameters.AddWithValue("@StationId", stationId)
                                command.Parameters.AddWithValue("@GroupId", group.GroupId)
                                ' A Nothing name is stored as an empty string.
                                command.Parameters.AddWithValue("@Name", If(group.Name, ""))
                                Await command.ExecuteNonQueryAsync()
                            End Using
                        Next
                        transaction.Commit()
                    End Using
                End Using
                Return True
            Catch ex As SqlException
                ReportError("writing the split groups", ex, silentMode)
                ' On failure the transaction has not been committed, so the table is left as it
                ' was before the call.
                Return False
            End Try
        End Function
    End Class
End Namespace

Imports System.Data.SqlClient
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadMedia
        ''' <summary>The artist groups (table ArtistGroups), deleted ones too when includeDeleted.</summary>
        Public Async Function ReadAllArtistGroupsAsync(includeDeleted As Boolean, silentMode As Boolean) As Task(Of ObjectResult(Of List(Of ArtistGroupInfo)))
            Try
                Dim groups As New List(Of ArtistGroupInfo)
                Using connection = Await Database.GetConnectionAsync()
                    ' One statement serves both cases. When @IncludeDeleted is 1, every row
                    ' passes. Otherwise a row passes only if its Deleted bit is clear, so other
                    ' status bits never hide it. Rows come back sorted by name.
                    Using command As New SqlCommand("SELECT ArtistGroupId, ArtistGroupName, ItemStatus FROM ArtistGroups WHERE @IncludeDeleted = 1 OR ItemStatus & @Deleted = 0 ORDER BY ArtistGroupName", connection)
                        ' The Boolean is sent as 1 or 0 to match the comparison with 1 in the SQL.
                        command.Parameters.AddWithValue("@IncludeDeleted", If(includeDeleted, 1, 0))
                        command.Parameters.AddWithValue("@Deleted", CInt(ItemStatusFlags.Deleted))
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                ' SafeItem supplies the given defaults (0, empty string) for a
                                ' value it can't read, so such a row still becomes a group instead
                                ' of stopping the read.
                                groups.Add(New ArtistGroupInfo(DatabaseMethods.SafeItem(reader, "ArtistGroupId", 0), DatabaseMethods.SafeItem(reader, "ArtistGroupName", "")) With {.ItemStatus = CType(DatabaseMethods.SafeItem(reader, "ItemStatus", 0), ItemStatusFlags)})
                            End While
                        End Using
                    End Using
                End Using
                Return New ObjectResult(Of List(Of ArtistGroupInfo))(groups)
            Catch ex As SqlException
                ' Only SqlException is caught here, and silentMode decides how ReportError
                ' presents it. Other exceptions reach the caller.
                ReportError("reading the artist groups", ex, silentMode)
                ' The exception travels back inside the result, so a caller can tell a failed read
                ' from an empty list.
                Return New ObjectResult(Of List(Of ArtistGroupInfo))(ex)
            End Try
        End Function

        ''' <summary>Adds the group (ID 0) or updates it; the result is its ID, which the group then holds.</summary>
        Public Async Function WriteArtistGroupAsync(group As ArtistGroupInfo, flags As WriteArtistGroupFlags) As Task(Of IntegerResult)
            Try
                Using connection = Await Database.GetConnectionAsync()
                    ' An ID above 0 takes the UPDATE path, whose batch ends with SELECT @Id so
                    ' that both paths return one scalar. An ID of 0 or less takes the INSERT path,
                    ' whose OUTPUT clause returns the new identity.
                    Using command As New SqlCommand(If(group.ArtistGroupId > 0,
                                                       "UPDATE ArtistGroups SET ArtistGroupName = @Name, ItemStatus = @Status WHERE ArtistGroupId = @Id; SELECT @Id",
                                                       "INSERT INTO ArtistGroups (ArtistGroupName, ItemStatus) OUTPUT INSERTED.ArtistGroupId VALUES (@Name, @Status)"), connection)
                        command.Parameters.AddWithValue("@Id", group.ArtistGroupId)
                        ' A Nothing name is written as an empty string.
                        command.Parameters.AddWithValue("@Name", If(group.ArtistGroupName, ""))
                        command.Parameters.AddWithValue("@Status", CInt(group.ItemStatus))
                        ' The group passed in is changed in place, so after an insert the caller's
                        ' own instance holds the generated ID instead of 0. On the update path the
                        ' scalar comes from @Id, not from a row, so it is the same value whether
                        ' or not a row matched.
                        group.ArtistGroupId = CInt(Await command.ExecuteScalarAsync())
                    End Using
                End Using
                Return New IntegerResult(group.ArtistGroupId)
            Catch ex As SqlException
                ' A failed write is not passed to ReportError; the exception only travels back in
                ' the result.
                Return New IntegerResult(ex)
            End Try
        End Function

        ''' <summary>Clears the group's deleted state.</summary>
        Public Async Function RestoreArtistGroupAsync(artistGroupId As Integer) As Task(Of Boolean)
            Try
                Using connection = Await Database.GetConnectionAsync()
                    ' ANDing with the complement of @Deleted clears that one bit and leaves every
                    ' other status bit as it was.
                    Using command As New SqlCommand("UPDATE ArtistGroups SET ItemStatus = ItemStatus & ~@Deleted WHERE ArtistGroupId = @Id", connection)
                        command.Parameters.AddWithValue("@Deleted", CInt(ItemStatusFlags.Deleted))
                        command.Parameters.AddWithValue("@Id", artistGroupId)
                        ' True when a row with that ID exists, including a group that was not
                        ' deleted; False when no row has the ID.
                        Return Await command.ExecuteNonQueryAsync() > 0
                    End Using
                End Using
            Catch ex As SqlException
                ' Failures here are always reported with silentMode True.
                ReportError("restoring an artist group", ex, True)
                Return False
            End Try
        End Function
    End Class
End Namespace

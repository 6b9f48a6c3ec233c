Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadDatabaseCore6

Partial Public MustInherit Class SyncProviderBase
	Implements IDisposable, INotifyPropertyChanged

	'========================== DATABASE ACCESS ==========================
#Region "Database Access"

	' ---------------------------- Write Database ----------------------------

	''' <summary>
	''' Write one or more Sync Database Rows
	''' </summary>
	''' <param name="rows">The rows to write</param>
	''' <param name="conn">The SQLLite connection object to use for the updates</param>
	''' <remarks>Adds a row if it does not exist, or updates the existing row.</remarks>
	Public Async Function WriteDbRowsAsync(rows As IEnumerable(Of MediaTransportFile),
										   conn As SQLite.SQLiteConnection) As Task

		' Exit if nothing to do
		If Not rows.Any() Then Exit Function

		' Create command object
		Using command As SQLite.SQLiteCommand = conn.CreateCommand
			' Loop through each row
			For Each row As MediaTransportFile In rows
				' Check if row to be updated
				If row IsNot Nothing AndAlso row.IsEdited AndAlso row.MediaId <> 0 Then

					' Declare DB text builder
					Dim text As New Text.StringBuilder

					' Check if row can be deleted, don't if loading from CSV (MediaId set in load method)
					If row.State = SyncDbRowStateEnum.Unknown AndAlso
					   Not row.CloudExists AndAlso
					   Not row.LocalExists Then
						' Remove the row from the database
						text.Append($"DELETE FROM {SyncDBTableName} WHERE Filename = @Filename")
						' A row that is Unknown and exists on neither side has nothing left to
						' track, so it is removed instead of saved. Rows are matched on
						' Filename, not MediaId.
						command.CommandText = text.ToString
						' Specify deleted row from database
						command.Parameters.AddWithValue("@Filename", row.Filename)
						' Delete the row from the database
						Await command.ExecuteNonQueryAsync
					Else
						' Update existing row in database
						With text
							' This is an upsert keyed on Filename. The UPDATE runs first, and
							' the INSERT below runs only when no row matched. MediaId is
							' rewritten too, so a file that receives a new MediaId keeps its
							' database row.
							.Append($"UPDATE {SyncDBTableName} SET ")
							.Append("MediaId = @MediaId,")
							.Append("Filename = @Filename,")
							.Append("State = @State,")
							.Append("LocalExists = @LocalExists,")
							.Append("LocalModifiedUtc = @LocalModifiedUtc,")
							.Append("LocalDeletedUtc = @LocalDeletedUtc,")
							.Append("CloudExists = @CloudExists,")
							.Append("CloudModifiedUtc = @CloudModifiedUtc,")
							.Append("CloudDeletedUtc = @CloudDeletedUtc,")
							.Append("CloudId = @CloudId")
							.Append(" WHERE Filename = @Filename")
						End With

						' Add command text
						command.CommandText = text.ToString
						' Add parameters, matching field types
						With command.Parameters
							' These parameters stay bound for the INSERT below, which uses the
							' same names. Any field added to one statement must be added to
							' the other and bound here.
							.AddWithValue("@MediaId", row.MediaId)
							.AddWithValue("@Filename", row.Filename)
							.AddWithValue("@State", row.State)
							.AddWithValue("@LocalExists", row.LocalExists)
							.AddWithValue("@LocalModifiedUtc", row.LocalModifiedUtc)
							.AddWithValue("@LocalDeletedUtc", row.LocalDeletedUtc)
							.AddWithValue("@CloudExists", row.CloudExists)
							.AddWithValue("@CloudModifiedUtc", row.CloudModifiedUtc)
							.AddWithValue("@CloudDeletedUtc", row.CloudDeletedUtc)
							.AddWithValue("@CloudId", row.CloudId)
						End With

						' Add the row to the database
						Dim rowsEdited As Integer = Await command.ExecuteNonQueryAsync

						' Add if no rows updated (as its a new row)
						If rowsEdited = 0 Then
							' Insert new row into database
							text.Clear()
							' This runs on the same command, so it reuses the parameters bound
							' for the UPDATE.
							text.Append($"INSERT INTO {SyncDBTableName} (MediaId,Filename,State,LocalExists,LocalModifiedUtc,LocalDeletedUtc,CloudExists,CloudModifiedUtc,CloudDeletedUtc,CloudId)")
							text.Append(" VALUES ")
							text.Append("(@MediaId,@Filename,@State,@LocalExists,@LocalModifiedUtc,@LocalDeletedUtc,@CloudExists,@CloudModifiedUtc,@CloudDeletedUtc,@CloudId);")
							' last_insert_rowid is per connection. It returns this insert's Id
							' only because the SELECT runs in the same command on the same
							' connection.
							text.Append("SELECT last_insert_rowid()")

							' Add command text
							command.CommandText = text.ToString

							' Insert the row into the database, and get the SyncDbId, assuming same connection
							' New last insert row ID value added to DB row object as well
							row.SyncDbId = CInt(Await command.ExecuteScalarAsync)
						End If
					End If

					' Mark row as being updated
					row.IsEdited = False

					' Reset first parameter and clear other parameter for next command
					command.Reset()

				End If
			Next
		End Using

	End Function

	''' <summary>
	''' Attempts to delete the Local Media item by moving it to the Recycle bin
	''' </summary>
	''' <param name="row">The MediaTransportFile object representing the item to delete</param>
	''' <returns>True if the delete was completed successfully, or false otherwise.</returns>
	Protected Async Function DeleteLocalMediaItemAsync(row As MediaTransportFile) As Task(Of Boolean)

		' Change the current row state as the file has now been removed locally
		row.State = SyncDbRowStateEnum.LocalDeleted

		' Log the change
		LogTransferAction("LOCAL DELETE", row, False)

		' Move the file to the Recycle Bin
		Dim deleteFlags As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.DeleteFiles Or MyriadMedia.WriteMediaItemFlags.SuppressSyncNotification
		' State was set to LocalDeleted before this await. If the state changes while the
		' delete is pending, the check below fails and the row's fields are left alone.
		Dim Result = Await SyncAppContext.Current.SyncEngine.MyriadDatabase.Media.DeleteItemAsync(row.MediaId, Nothing, New Media.DeleteItemParams(deleteFlags))

		' Update the database if successfully deleted
		If Result.Result AndAlso (row.State = SyncDbRowStateEnum.LocalDeleted) Then
			' Mark Local File as Deleted
			row.LocalDeletedUtc = RoundUpToSecond(Now.ToUniversalTime)

			' Mark as no longer existing, also ensure LocalModifiedUtc is reset
			row.LocalExists = False
			row.LocalModifiedUtc = Nothing

			' Update LocalDeletion counter
			LocalDeletionCount += 1

			' Mark Row State as nothing to do
			row.State = SyncDbRowStateEnum.Unknown

			' Now log and record the fact that the file has been deleted from Playout
			AddToLog(String.Format(My.Resources.SyncResources.DeletedMediaItemValueText, row.FileTitle), True)
		End If

		' This returns the delete result even when the row was left unchanged. The row is not
		' written to the database here.
		Return Result.Result
	End Function

	''' <summary>
	''' Update the current Modified database row with relevant information
	''' </summary>
	''' <param name="modified">Information about which media file has been updated, and the last modified information</param>
	''' <param name="conn">Database connection to use</param>
	Protected Async Function UpdateDbModifiedMedia(modified As MediaItemModifiedInfo, conn As SQLite.SQLiteConnection) As Task

		' Find row associated with the modified item
		Dim row As MediaTransportFile = Nothing
		' This finds the tracked row by key. If no key matches, row stays Nothing.
		For Each kvp In _cloudDbRows
			If kvp.Key = modified.MediaId Then
				row = kvp.Value
				Exit For
			End If
		Next

		' Add Row to database if doesn't exist (unlikely, but possible)
		If row Is Nothing Then
			' The media item is not tracked yet, so a new row is created for it. TryAdd leaves
			' any existing entry in place.
			row = New MediaTransportFile(modified.MediaId)
			_cloudDbRows.TryAdd(modified.MediaId, row)
		End If

		' Cancel any current transfer if file is being updated
		If row.State = SyncDbRowStateEnum.CloudToLocalDownloading OrElse
		   row.State = SyncDbRowStateEnum.LocalToCloudUploading Then
			' The old source is cancelled to stop the running transfer. A fresh source is then
			' set so later transfers for this row do not start already cancelled.
			row.CancellationTokenSource.Cancel()
			row.CancellationTokenSource = New CancellationTokenSource
		End If

		' Delete any temporary playout backup if it exists
		Dim backupFile = Path.Combine(Settings.TempFolder, $"PlayoutBackup_{row.Filename}")
		' A failed delete is ignored so the database update below still happens.
		If File.Exists(backupFile) Then
			Try
				File.Delete(backupFile)
			Catch ex As Exception
				' File couldn't be deleted as its open somewhere, this is currently unsupported
				' It will be overwritten or deleted next time the file is accessed by playout
			End Try
		End If

		' Update database
		row.CloudExists = False
		' All cloud-side values are cleared so the local copy counts as the only current
		' version.
		row.CloudModifiedUtc = Date.MinValue
		row.CloudDeletedUtc = Date.MinValue
		row.IsQueuedForDeletion = False
		row.LocalExists = True
		' ReadDbRowsAsync applies the same RoundUpToSecond, so stored and in-memory times
		' compare alike.
		row.LocalModifiedUtc = RoundUpToSecond(modified.LastModifiedUtc)
		row.LocalDeletedUtc = Nothing
		' NewerLocal flags the item for upload. WriteDbRowsAsync saves the row only when
		' IsEdited is True and MediaId is not 0.
		row.State = SyncDbRowStateEnum.NewerLocal

		' Update the database default row to be a modification
		Await WriteDbRowsAsync({row}, conn)
	End Function

	''' <summary>
	''' Reads all Sync database rows and returns them in a dictionary keyed by MediaId
	''' </summary>
	Protected Async Function ReadDbRowsAsync(conn As SQLite.SQLiteConnection) As Task(Of ConcurrentDictionary(Of Integer, MediaTransportFile))

		' Declare new tracking dictionary
		Dim dict As New ConcurrentDictionary(Of Integer, MediaTransportFile)

		' Create command object
		Using command As SQLite.SQLiteCommand = conn.CreateCommand
			' Fetch all database rows ordered by MediaId
			command.CommandText = $"SELECT * FROM {SyncDBTableName} ORDER BY MediaId"

			' Fetch the reader
			Using reader As Data.Common.DbDataReader = Await command.ExecuteReaderAsync
				' Loop reader to create SyncDBTransferFiles
				Do While Await reader.ReadAsync
					' Create transfer file, including internal MediaId
					Dim transferFile As New MediaTransportFile(reader.Item("MediaId"))
					' Columns that are NULL are skipped, which leaves each property at its
					' default.
					With transferFile
						' Store ID
						.SyncDbId = reader.Item("Id")

						' Populate based on range of possibilities
						.LocalExists = reader.Item("LocalExists")
						' Stored times are marked as UTC without conversion. This means they
						' must have been written as UTC.
						If Not DBNull.Value.Equals(reader.Item("LocalModifiedUtc")) Then .LocalModifiedUtc = RoundUpToSecond(Date.SpecifyKind(Convert.ToDateTime(reader.Item("LocalModifiedUtc")), DateTimeKind.Utc))
						If Not DBNull.Value.Equals(reader.Item("LocalDeletedUtc")) Then .LocalDeletedUtc = RoundUpToSecond(Date.SpecifyKind(Convert.ToDateTime(reader.Item("LocalDeletedUtc")), DateTimeKind.Utc))
						.CloudExists = reader.Item("CloudExists")
						If Not DBNull.Value.Equals(reader.Item("CloudModifiedUtc")) Then .CloudModifiedUtc = RoundUpToSecond(Date.SpecifyKind(Convert.ToDateTime(reader.Item("CloudModifiedUtc")), DateTimeKind.Utc))
						If Not DBNull.Value.Equals(reader.Item("CloudDeletedUtc")) Then .CloudDeletedUtc = RoundUpToSecond(Date.SpecifyKind(Convert.ToDateTime(reader.Item("CloudDeletedUtc")), DateTimeKind.Utc))
						' A NULL CloudId becomes Nothing, so an item never uploaded has no
						' cloud identifier.
						.CloudId = If(DBNull.Value.Equals(reader.Item("CloudId")), Nothing, reader.Item("CloudId"))
					End With

					' Add data to collection
					dict.TryAdd(transferFile.MediaId, transferFile)
				Loop
			End Using
		End Using

		' Return Tracking data
		Return dict
	End Function

#End Region


End Class

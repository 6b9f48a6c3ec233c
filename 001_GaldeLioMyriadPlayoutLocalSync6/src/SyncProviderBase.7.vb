Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports GaldeLio.Common6.UI.General
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadSyncCore6
Imports Telerik.Windows.Data

Partial Public MustInherit Class SyncProviderBase
    Implements IDisposable, INotifyPropertyChanged

#Region "Copy the remote DB tables to the local DB."

    ''' <summary>
    ''' Copy the subsets of the changed data since the last copy.
    ''' </summary>
    Protected Overridable Async Function SyncFilesAsync() As Task

        Dim dbRowsCount As Integer

        ' A transfer starts only if at least one row has no current action. Otherwise only the
        ' final import runs.
        If _cloudDbRows.Where(Function(kvp) kvp.Value.CurrentAction = PlayoutBackupActionEnum.None).OrderBy(Of Integer)(Function(kvp) kvp.Key).ToList().Count > 0 Then

            ' When no file resolves, the method returns here and skips the final import.
            If Not ResolveFiles(_cloudDbRows).Any Then
                Exit Function
            End If

            FileTransferIsActive = True

            Try
            'Phase 1: Bring the backup directory in sync.
            Dim seqDbRows As List(Of KeyValuePair(Of Integer, MediaTransportFile)) = Nothing

            Using syncDbConnection As SQLiteConnection = Await SyncAppContext.Current.SyncEngine.SyncDatabase.OpenConnectionAsync

                ' The passes run in a fixed order: timeslot DBs, existing files, backup-pending
                ' files, then play-directory pending entries. Each pass selects rows by their
                ' state at that moment, so a row changed in an earlier pass can fall into a later
                ' one.
                For seq As Integer = 1 To 4

                    Select Case seq

                        Case 1
                            ' In the first pass we only process and correct timeslot DB's.
                            seqDbRows = _cloudDbRows.Where(Function(kvp) kvp.Value.State = SyncDbRowStateEnum.BackupTimeslotPending Or
                                                                         kvp.Value.State = SyncDbRowStateEnum.BackupTimeslotExists Or
                                                                         kvp.Value.State = SyncDbRowStateEnum.CaptionTimeslotCreate).OrderBy(Of Integer)(Function(kvp) kvp.Key).ToList()

                        Case 2
                            ' In the second pass we only process and correct Backup / Play Directory files.
                            seqDbRows = _cloudDbRows.Where(Function(kvp) kvp.Value.State = SyncDbRowStateEnum.BackupExistsFile Or
                                                                         kvp.Value.State = SyncDbRowStateEnum.PlayExistsFile).OrderBy(Of Integer)(Function(kvp) kvp.Key).ToList()

                        Case 3
                            ' In the third pass we only process and correct Backup Pending Files..
                            seqDbRows = _cloudDbRows.Where(Function(kvp) kvp.Value.State = SyncDbRowStateEnum.BackupAllFilePending).OrderBy(Of Integer)(Function(kvp) kvp.Key).ToList()

                        Case 4
                            ' In the forth pass we process the remaining, play directory pending entries.
                            seqDbRows = _cloudDbRows.Where(Function(kvp) kvp.Value.State = SyncDbRowStateEnum.BackupEntryOnlyPending Or
                                                                         kvp.Value.State = SyncDbRowStateEnum.PlayExistsPending).OrderBy(Of Integer)(Function(kvp) kvp.Key).ToList()

                    End Select

                    ' The count is taken once per pass. An empty pass skips the row loop, so the
                    ' progress division never sees zero.
                    dbRowsCount = seqDbRows.Count

                    ' Correct any Timeslot DB's In this pass.
                    For idx As Integer = 0 To dbRowsCount - 1

                        ' Each pass stops at the first row where the provider is not running. Exit
                        ' For leaves only this row loop, so later passes start but stop at once,
                        ' and the full write after the passes still runs.
                        If Status <> SyncProviderStatusEnum.Running Then
                            CurrentProgress.CurrentActionProgress = Nothing
                            TotalProgress.CurrentActionProgress = Nothing
                            Exit For
                        End If

                        Dim kvp As KeyValuePair(Of Integer, MediaTransportFile) = seqDbRows(idx)
                        Dim dbRow As MediaTransportFile = kvp.Value

                        CurrentProgress.CurrentActionCaption = String.Format(My.Resources.SyncResources.SyncingValueText, dbRow.Filename)

                        Select Case dbRow.State

                            Case SyncDbRowStateEnum.CaptionTimeslotCreate
                                ' Create a new timeslot caption file.
                                Await ImportMediaAsync(_cloudDbRows)
                                Continue For

                            ' Pending rows only advance progress. They are not written back until
                            ' the final save.
                            Case SyncDbRowStateEnum.BackupTimeslotPending, SyncDbRowStateEnum.BackupAllFilePending ' Forward compatibility
                                ' The progress value is (idx + 1) / count * 100, so the third row
                                ' of four gives 75.
                                TotalProgress.CurrentActionProgress = ToRange(CType(idx + 1, Double) / CType(dbRowsCount, Double) * 100, 0, 100)
                                Continue For

                            Case SyncDbRowStateEnum.None
                                dbRow.Action = PlayoutBackupActionEnum.None
                                TotalProgress.CurrentActionProgress = ToRange(CType(idx + 1, Double) / CType(dbRowsCount, Double) * 100, 0, 100)
                                Continue For

                            Case Else
                                ' Run the PreSync State detection algorithm again On this entry.

                                Await PreSyncStateCheckAsync()

                        End Select

                        Select Case dbRow.Action

                            Case PlayoutBackupActionEnum.Delete

                        End Select

                        ' A row whose state ends up as None counts as synced and is recorded as
                        ' the last synced item.
                        If dbRow.State = SyncDbRowStateEnum.None Then

                            dbRow.IsEdited = True
                            LastSyncedMediaId = dbRow.MediaId
                            LastSyncedItemDateUtc = Date.UtcNow
                            dbRow.Action = PlayoutBackupActionEnum.None

                        End If

                        ' Save the current file edit status in the Sync DB.
                        Await WriteDbRowsAsync({dbRow}, syncDbConnection)

                        If Status = SyncProviderStatusEnum.Running Then

                            ' Now import a new caption ( if one is pending.
                            Await ImportMediaAsync(_cloudDbRows)

                        End If

                        TotalProgress.CurrentActionProgress = ToRange(CType(idx + 1, Double) / CType(dbRowsCount, Double) * 100, 0, 100)

                    Next

                Next

                ' Now save all changes In the sync DB row.
                ' Ensures that any changes are recorded although we abort the copy process.
                Await WriteDbRowsAsync(_cloudDbRows.Select(Function(r) r.Value), syncDbConnection)

            End Using

            Finally
            ' The flag is cleared even if an exception leaves the Using block.
            FileTransferIsActive = False
            End Try

        End If

        ' Double check by importing all files again.
        Await ImportMediaAsync(_cloudDbRows)

    End Function

#End Region

End Class

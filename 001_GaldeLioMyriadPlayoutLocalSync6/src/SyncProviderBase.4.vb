Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.CoreData
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadSyncCore6.Errors
Imports GaldeLio.MyriadSyncCore6.ResponseObjects
Imports GaldeLio.MyriadSyncCore6.Tables
Imports GaldeLio.Localisation

Partial Public MustInherit Class SyncProviderBase
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Returns locally deleted media limited to groups listed in Settings.MediaSyncItems, and sets
    ''' the progress caption back to monitoring when done.
    ''' </summary>
    Public Overridable Async Function ReadLocalDeletedMediaAsync(uselastSyncDate As Boolean, deletedBeforeUtc As Date) As Task(Of List(Of MediaItemDeletedInfo))

        CurrentProgress.CurrentActionCaption = My.Resources.BackupResources.ReadingLocalDeletedMediaEllipsisText

        Dim deletedIds As New List(Of MediaItemDeletedInfo)
        Try
            deletedIds.AddRange(Await _deletedMedia.GetDeletedItemsAsync(uselastSyncDate, deletedBeforeUtc))

            ' Only keep deleted Media that came from this sync group
            Dim totalCount = deletedIds.Count
            For i = deletedIds.Count - 1 To 0 Step -1

                ' Walking the list from the end lets RemoveAt drop an entry without shifting the
                ' indexes still to be visited.
                If Settings.MediaSyncItems.Where(Function(c) c.GroupId = deletedIds(i).GroupId).FirstOrDefault Is Nothing Then
                    ' Not one of our groups
                    deletedIds.RemoveAt(i)
                End If

                CurrentProgress.CurrentActionProgress = CDbl(totalCount - i) / CDbl(totalCount) * 100
            Next

        Catch ex As Exception
            ' The failure is logged, not rethrown. The list is returned as it stood, and it is
            ' empty if the read itself failed.
            AddToLog(String.Format(My.Resources.BackupResources.FailedToCheckForDeletedItemsValueText, ex.Message), True)
        End Try

        CurrentProgress.CurrentActionCaption = My.Resources.GeneralResources.MonitoringText

        ' The caller always gets the items ordered by MediaId, whatever order the source returned.
        Return deletedIds.OrderBy(Function(c) c.MediaId).ToList

    End Function

    ''' <summary>
    ''' Imports only items in AvailableForImport, in ascending key order. A Nothing or empty
    ''' dictionary does nothing. An existing media item with the same id is deleted first so the
    ''' import replaces it.
    ''' </summary>
    Protected Overridable Async Function ImportMediaAsync(items As ConcurrentDictionary(Of Integer, MediaTransportFile)) As Task


        If items?.Any Then

            Dim transportFiles = (From kvp In items
                                  Where kvp.Value.State = SyncDbRowStateEnum.AvailableForImport
                                  Order By kvp.Key
                                  Select kvp.Value).ToList


            ' Try to import the files
            For i = 0 To transportFiles.Count - 1

                Dim done As Boolean

                Dim transportFile = transportFiles(i)

                ' Files whose temp file is missing are skipped untouched and unsaved, so they stay
                ' AvailableForImport and are tried again on a later call. The state is checked
                ' again because the snapshot above holds the same objects the dictionary does.
                If transportFile.State = SyncDbRowStateEnum.AvailableForImport AndAlso File.Exists(transportFile.TempFile) Then

                    ' blank signifies ok
                    Dim importMediaFileResult As New MyriadMedia.ImportMediaFileResult

                    ' Always ignore FromDate when processing transport files now as the item may have been downloaded some time ago during a show but now not part
                    ' of that current show but part of the current download
                    done = True

                    ' Check if it already exists, it will overwrite without confirming, so we need to delete the existing one 
                    ' to be on the safe side
                    Dim mediaToOverwrite = Await SyncAppContext.Current.SyncEngine.MyriadDatabase.Media.ReadItemStatusAsync(transportFile.MediaId, True)

                    ' With no existing item, done stays True and the import goes ahead.
                    If mediaToOverwrite IsNot Nothing Then
                        done = Await SyncAppContext.Current.SyncEngine.MyriadDatabase.Media.DeleteItemAsync(transportFile.MediaId, Nothing, True)
                    End If

                    ' When deleting the existing item fails, the import is not attempted. Continue
                    ' For also skips the database save at the end of the loop.
                    If Not done Then

                        Dim failureMessage = String.Format(My.Resources.DatabaseResources.FailedToImportIntoMediaCouldNotDeleteExistingItemValueText, transportFile.TempFile, transportFile.MediaId)
                        AddToLog(failureMessage, True)
                        ___BRDebug.Append2(DebugMode.Error, failureMessage)

                        ' Failed to import and there were no failure tries so we notify the user
                        If transportFile.ImportFailCount = 0 Then

                            Dim notificationParams As New NotificationParams

                            notificationParams.Title = My.Resources.SyncResources.MediaSyncImportFailedText
                            notificationParams.SimpleText = String.Format(My.Resources.SyncResources.LocalSyncEncounteredProblemAttemptingToImportFileValueText, transportFile.Filename)
                            notificationParams.LongText = My.Resources.SyncResources.ErrorInfoCouldNotDeleteExistingItemRetriesWillContinueText

                            Await SendNotificationAsync(NotificationTypeEnum.MediaSyncImportFailed, notificationParams)

                        End If

                        ' The count rises on every failure, but only the first failure in a run
                        ' notifies staff. A later success sends one success notice and resets the
                        ' count to zero.
                        transportFile.ImportFailCount += 1
                        Continue For
                    End If

                    ' Try to import this transport file. There is no need to insert a record anywhere, the DB triggers will automatically deal with it
                    importMediaFileResult = Await SyncAppContext.Current.SyncEngine.MyriadDatabase.Media.ImportTransportFileAsync(transportFile.MediaId, transportFile.TempFile, _importTransportFileParams, True)

                    ' It's possible for the Wait Period to somehow get expired before we reach this point
                    ' The method above takes those periods into account and will check and meet the same criteria for FromDateUtc internally
                    If importMediaFileResult.Success Then

                        ' State is checked again after the awaited import. If it changed
                        ' meanwhile, the item is not marked imported and the fail count is kept,
                        ' but the row is still saved below.
                        If transportFile.State = SyncDbRowStateEnum.AvailableForImport Then

                            ' Mark as imported
                            transportFile.LocalExists = True
                            ' ToUniversalTime treats a value of unspecified kind as local time.
                            transportFile.LocalModifiedUtc = RoundUpToSecond(CDate(importMediaFileResult.MediaItem.LastModifiedDateTime).ToUniversalTime)
                            transportFile.LocalDeletedUtc = Nothing

                            transportFile.State = SyncDbRowStateEnum.NoActionRequired

                            AddToLog(String.Format(My.Resources.GeneralResources.ImportedValueText, transportFile.Filename), True)

                            LastSyncedMediaId = transportFile.MediaId
                            LastSyncedItemDateUtc = Date.UtcNow

                            If transportFile.ImportFailCount > 0 Then

                                Dim notificationParams As New NotificationParams

                                notificationParams.Title = My.Resources.SyncResources.MediaSyncImportSucceededText
                                notificationParams.SimpleText = String.Format(My.Resources.SyncResources.LocalSyncSucceededInImportingFileValueText, transportFile.Filename)

                                Await SendNotificationAsync(NotificationTypeEnum.MediaSyncImportSucceeded, notificationParams)

                            End If

                            ' Success! reset
                            transportFile.ImportFailCount = 0

                        End If

                    Else
                        Dim failureMessage = String.Format(My.Resources.BackupResources.FailedToImportValueIntoMediaIdText, transportFile.TempFile, transportFile.MediaId, importMediaFileResult.FailureReason)
                        AddToLog(failureMessage, True)
                        ___BRDebug.Append2(DebugMode.Error, failureMessage)

                        ' Failed to import and there were no failure tries so we notify the user
                        If transportFile.ImportFailCount = 0 Then

                            Dim notificationParams As New NotificationParams

                            notificationParams.Title = My.Resources.SyncResources.MediaSyncImportFailedText
                            notificationParams.SimpleText = String.Format(My.Resources.SyncResources.LocalSyncEncounteredProblemAttemptingToImportFileValueText, transportFile.Filename)
                            notificationParams.LongText = String.Format(My.Resources.SyncResources.ErrorInfoRetriesWillContinueText, importMediaFileResult.FailureReason)

                            Await SendNotificationAsync(NotificationTypeEnum.MediaSyncImportFailed, notificationParams)
                        End If

                        transportFile.ImportFailCount += 1

                    End If

                    ' Save changes
                    Using conn As SQLiteConnection = Await SyncAppContext.Current.SyncEngine.SyncDatabase.OpenConnectionAsync

                        ' Each file's row is written on its own connection straight after its
                        ' attempt, so files already processed keep their saved state if a later
                        ' file throws.
                        Await WriteDbRowsAsync(New MediaTransportFile() {transportFile}, conn)
                    End Using

                End If

            Next

        End If

    End Function

End Class

' Partial base class for a sync provider that pushes playout backup media one way, from local
' storage to the cloud. StartupAsync must run first: it creates the cancellation source, the wait
' handles and the file throttle, and it initialises each media sync group. ExecuteCheckNow then
' sets IsFullSync and signals _syncEvent to ask for a full pass. ResolveFiles turns rows whose
' state is unknown into a list of transfer actions. Dispose releases the handles that StartupAsync
' created.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common
Imports GaldeLio.Common.Logging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadPlayoutLocalSync6.My.Resources
Imports System.IO
Imports System.Data.SqlClient
Imports System.Collections.Concurrent
Imports System.Text

Partial Public MustInherit Class SyncProviderBase
 Implements IDisposable, INotifyPropertyChanged

#Region " Properties "

#End Region

    ''' <summary>
    ''' Returns quietly when the user may not sync. The vbLf argument puts a line break into the
    ''' resource prompt. _syncEvent must already exist, so StartupAsync has to run first.
    ''' </summary>
    Public Overridable Sub ExecuteCheckNow()
        If CanUserSync = False Then Exit Sub

        If MessageBox.Show(String.Format(SyncResources.OperationMayTakeTimeToCompleteIfSyncingManyMediaItemsContinuePromptText, vbLf), SyncAppContext.Current.ApplicationInfo.Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            AddToLog(SyncResources.StartedFullSyncText, True)

            ' IsFullSync is set before the event is signalled, so whatever wakes on _syncEvent
            ' already sees the full-sync request.
            IsFullSync = True
            _syncEvent.Set()
        End If
    End Sub


    ''' <summary>
    ''' Deletes top-level files in Settings.TempFolder that match PlayoutBackup_*.*. With an age of
    ''' zero or less, every matching file is deleted.
    ''' </summary>
    Public Overridable Sub CleanupTempFiles(age As TimeSpan)
        Dim myfiles As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Settings.TempFolder, FileIO.SearchOption.SearchTopLevelOnly, "PlayoutBackup_*.*")
        For Each myfile In myfiles
            Dim bAddToDeleteList As Boolean = True

            'If age is 0 delete everything
            If age > TimeSpan.Zero Then
                Dim fs As New IO.FileInfo(myfile)
                ' A file is deleted only when it has gone unwritten for longer than age. For
                ' example, with an age of one day, a file last written two days ago is deleted and
                ' one written an hour ago is kept.
                bAddToDeleteList = fs.LastWriteTimeUtc + age < Date.UtcNow
            End If

            If bAddToDeleteList = True Then
                Try
                    ' A failed delete, such as a locked file, is ignored so the loop can go on to
                    ' the remaining files.
                    File.Delete(myfile)


                Catch ex As Exception

                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns only the rows that need a transfer action. Rows with MediaId 0 are skipped. Of the
    ''' other rows, only those in the Unknown state are examined.
    ''' </summary>
    Protected Overridable Function ResolveFiles(rows As ConcurrentDictionary(Of Integer, MediaTransportFile)) As List(Of MediaTransportFile)
        Dim returnval As New List(Of MediaTransportFile)

        For Each row In rows
            Dim item As MediaTransportFile = row.Value
            Dim bIsNotCloud As Boolean = False
            If item.MediaId = 0 Then

            Else
                Select Case item.State
                    Case SyncDbRowStateEnum.Normal
                    Case SyncDbRowStateEnum.LocalModified   'Nothing to do on cloud

                    Case SyncDbRowStateEnum.LocalDeleted    'Nothing to do on cloud

                    Case SyncDbRowStateEnum.Saved
                    Case SyncDbRowStateEnum.CloudModified   'Nothing to do on cloud

                    Case SyncDbRowStateEnum.CloudDeleted    'Nothing to do on cloud

                    Case SyncDbRowStateEnum.Unknown
                        Dim NewAction As PlayoutBackupActionEnum = PlayoutBackupActionEnum.None

                        If item.LocalExists = False AndAlso item.CloudExists = False Then
                            'No recs, so nothing to sync
                            item.State = SyncDbRowStateEnum.Normal

                        ElseIf item.LocalExists = False AndAlso item.CloudExists = True Then
                            ' When only the cloud copy exists, both branches leave the action
                            ' None, because sync runs only from local to cloud. The row ends up
                            ' Normal.
                            If item.LocalDeletedUtc IsNot Nothing Then
                                If item.CloudModifiedUtc.Value < item.LocalDeletedUtc.Value Then
                                    'Local file deleted since last sync so no nothing to do
                                Else
                                    'Local file was added/modified since last sync
                                    'Do nothing - there is a strict one-way sync pattern from Local to Cloud
                                End If
                            End If
                        ElseIf item.LocalExists = True AndAlso item.CloudExists = False Then
                            If item.CloudDeletedUtc IsNot Nothing Then
                                ' The cloud record is removed only if the cloud delete is no
                                ' earlier than the last local modification. This needs
                                ' LocalModifiedUtc to have a value whenever the local file exists.
                                If item.LocalModifiedUtc.Value <= item.CloudDeletedUtc.Value Then
                                    'Cloud file deleted
                                    NewAction = PlayoutBackupActionEnum.DeleteRemoteFromLocalDb
                                Else
                                    'Local file created/modified after Cloud delete since last sync, so need to sync
                                    'Do nothing - there is a strict one-way sync pattern from Local to Cloud
                                End If
                            End If
                        ElseIf item.LocalExists = True AndAlso item.CloudExists = True Then
                            If item.CloudModifiedUtc IsNot Nothing Then
                                ' A 2-second tolerance is used. With local 10:00:00 and cloud
                                ' 10:00:05, the local time plus 2 s is earlier than the cloud
                                ' time, so the file is uploaded again. With cloud 10:00:01, the
                                ' times count as equal and the row becomes Normal. With local
                                ' 10:00:05 and cloud 10:00:00, nothing happens.
                                If item.LocalModifiedUtc.Value <= item.CloudModifiedUtc.Value.AddSeconds(2) Then
                                    If item.CloudModifiedUtc Is Nothing OrElse item.LocalModifiedUtc.Value.AddSeconds(2) < item.CloudModifiedUtc Then
                                        NewAction = PlayoutBackupActionEnum.CreateRemoteFromLocalFile
                                    Else
                                        item.State = SyncDbRowStateEnum.Normal
                                    End If
                                Else
                                    'Local file updated
                                    'Do nothing - there is a strict one-way sync pattern from Local to Cloud
                                End If
                            End If
                        End If

                        item.Action = NewAction
                        ' bIsNotCloud is False here, so any row left without an action is marked
                        ' Normal.
                        If item.Action = PlayoutBackupActionEnum.None AndAlso bIsNotCloud = False Then item.State = SyncDbRowStateEnum.Normal

                        If item.Action <> PlayoutBackupActionEnum.None Then returnval.Add(item)

                End Select

            End If
        Next

        Return returnval
    End Function

    ''' <summary>
    ''' Builds a single line with the file's cloud and local flags and timestamps, shown in local
    ''' time, with an empty field for each null timestamp. The line goes to the debug output and to
    ''' AddToLog.
    ''' </summary>
    Public Overridable Sub LogTransferAction(prefix As String, item As MediaTransportFile, Optional addToUI As Boolean = True)
        Dim sb As New StringBuilder($"{prefix}: {item.Filename} ")
        sb.Append($"{NameOf(item.CloudId)}:{item.CloudId}, ")
        sb.Append($"{NameOf(item.CloudExists)}:{item.CloudExists}, ")
        sb.Append($"CloudDeleted local:{If(item.CloudDeletedUtc IsNot Nothing, item.CloudDeletedUtc.Value.ToLocalTime, "")}, ")
        sb.Append($"CloudModified local:{If(item.CloudModifiedUtc IsNot Nothing, item.CloudModifiedUtc.Value.ToLocalTime, "")}, ")


        sb.Append($"{NameOf(item.LocalExists)}:{item.LocalExists}, ")
        sb.Append($"LocalDeleted local:{If(item.LocalDeletedUtc IsNot Nothing, item.LocalDeletedUtc.Value.ToLocalTime, "")}, ")
        sb.Append($"LocalModified local:{If(item.LocalModifiedUtc IsNot Nothing, item.LocalModifiedUtc.Value.ToLocalTime, "")}, ")
        ___BRDebug.Append2(DebugMode.Debug, sb.ToString())
        AddToLog(sb.ToString(), addToUI)
    End Sub

    ''' <summary>
    ''' The base version returns Nothing. A derived provider supplies the real cloud state.
    ''' </summary>
    Public Overridable Async Function GetGlobalStateAsync() As Task(Of ConcurrentDictionary(Of Integer, MediaTransportFile))
        Await Task.CompletedTask
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a database connection and closes it at once, only to prove that the local database can
    ''' be reached. Any failure is rethrown as CloudStateException, with the original exception kept
    ''' as the inner exception.
    ''' </summary>
    Private Async Function CheckLocalMyriadIsAvailableAsync() As Task
        Try
            Using cn As SqlConnection = Await CType(SyncAppContext.Current.SyncEngine.MyriadDatabase, MyriadDatabaseBase).FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(CType(SyncAppContext.Current.SyncEngine.MyriadDatabase, MyriadDatabaseBase).DatabaseName, True)
            End Using
        Catch ex As Exception
            Throw New CloudStateException(SyncResources.LocalMyriadDataIsNotAvailableText, ex)
        End Try
    End Function

    Public Overridable Async Function StartupAsync() As Task
        ' A second call while running does nothing. _isRunning is set only at the end, after setup
        ' is complete.
        If _isRunning Then Return

        ' With no media ranges configured, the provider logs the reason and shuts down instead of
        ' starting.
        If Settings.MediaSyncItems.Count = 0 Then
            AddToLog(SyncResources.NoMediaRangesConfiguredConfigureMediaToBeSyncedText, True)
            Await ShutdownAsync()
            Return
        End If

        Status = SyncProviderStatusEnum.Starting
        _cts = New CancellationTokenSource()
        ' Both events start signalled, so the first wait on either one passes without blocking.
        _syncEvent = New ManualResetEventSlim(True)
        _StoppedEvent = New ManualResetEventSlim(True)
        ' Reads the per-file throttle from the registry, with a default of 0. The Max and Min
        ' calls clamp the value to between 0 and 300 seconds.
        _fileThrottle = TimeSpan.FromSeconds(ModGeneral.Min(ModGeneral.Max(BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\WOW6432Node\GaldeLio\Profiles\(Shared)\Myriad v6\LocalSync", "CloudFileThrottleSec", 0), 0), 300))

        For Each syncGroup In Settings.MediaSyncItems
            syncGroup.MyriadDatabase = SyncAppContext.Current.SyncEngine.MyriadDatabase
            Try
                ' A group that fails to initialise is logged and skipped, so the remaining groups
                ' still start.
                syncGroup.Initialise(CType(Me, IMediaSyncGroupCallback))
            Catch ex As Exception
                AddToLog(ex.Message, True)
                ___BRDebug.AppendException2(ex)
            End Try
        Next

        _isEnabled = True
        NotifyPropertyChanged("IsEnabled")
        _isRunning = True
    End Function

    ''' <summary>
    ''' Returns False and leaves GlobalCloudSyncState unchanged when reading the cloud state throws.
    ''' On success, it stores the result, which may be Nothing in the base class.
    ''' </summary>
    Public Overridable Async Function DoCloudStartupChecksAsync() As Task(Of Boolean)
        Dim globalState As ConcurrentDictionary(Of Integer, MediaTransportFile) = Nothing
        Try
            globalState = Await GetGlobalStateAsync()
        Catch ex As Exception
            AddToLog(String.Format(SyncResources.ErrorReadingFilesValueText, ex.Message), True)
            ___BRDebug.AppendException2(ex)
            Return False
        End Try

        GlobalCloudSyncState = globalState
        CurrentProgress.CurrentActionCaption = GeneralResources.StartingEllipsisText
        Return True
    End Function

    Public Overridable Async Function SaveSettingsAsync() As Task
        ' The settings are saved through the sync engine's profile, not by this provider.
        Await SyncEngine.Settings.SaveProfileAsync()
    End Function

    Protected Overridable Async Function SyncDatabaseBackupsAsync() As Task
        Await Task.CompletedTask
    End Function


#Region "IDisposable Support "
    ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Each handle is disposed and set to Nothing, and disposedValue stops a second call from
        ' disposing anything again.
        If Not Me.disposedValue Then
            If disposing Then
                If _cts IsNot Nothing Then _cts.Dispose()
                _cts = Nothing

                If _syncEvent IsNot Nothing Then _syncEvent.Dispose()
                _syncEvent = Nothing

                If _StoppedEvent IsNot Nothing Then _StoppedEvent.Dispose()
                _StoppedEvent = Nothing

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Finalization is suppressed because the managed handles have already been released by
        ' Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

' Keeps a local file cache of media in step with a remote media store and a server database,
' tracking each item's state in a t_media table of an SQLite sync database. A long-running loop in
' CheckForMediaToSyncAsync sleeps on _syncEvent, which is set by the countdown timer,
' ExecuteCheckNow, SyncItemNow and group-change callbacks. Each pass opens the server database,
' checks the server and free disk space, and collects media ids from all groups or only changed
' ones. It then reconciles them against t_media and copies files through ordered lists of delete,
' rename, download and rename steps, before marking and removing deleted items. _lock guards the
' changed groups, the sync-now list, the sync type and the cancellation token, and StartupAsync
' must run first to load the saved timestamps and start the loop.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.ToastNotificationHost
Imports GaldeLio.Common6.UI.ViewModel.Base
Imports GaldeLio.Directory6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.DataLocations
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DataModel
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaUtils
Imports GaldeLio.MyriadSyncCore6
Imports GeneralResources = GaldeLio.MyriadPlayoutLocalSync6.My.Resources.GeneralResources
Imports SyncResources = GaldeLio.MyriadPlayoutLocalSync6.My.Resources.SyncResources
Imports PlayoutStringResources = GaldeLio.MyriadPlayoutLocalSync6.My.Resources.PlayoutStringResources
Imports BackupResources = GaldeLio.MyriadPlayoutLocalSync6.My.Resources.BackupResources
Imports DatabaseResources = GaldeLio.MyriadPlayoutLocalSync6.My.Resources.DatabaseResources

''' <summary>
''' This provider keeps the local media cache in sync with the media held by the Myriad database
''' </summary>
Public Class LocalCacheProvider
    Inherits SyncProviderBase
    Implements IMediaSyncGroupCallback
    ''' <summary>
    ''' Disk Full Win32 Error
    ''' </summary>
    Public Const ERROR_DISK_FULL As Integer = 112
    ''' <summary>
    ''' Chunk size to download files from media server
    ''' </summary>
    Private Const DOWNLOAD_CHUNK_SIZE As Integer = 1048576
    ''' <summary>
    ''' Minimum available drive space in bytes
    ''' </summary>
    Private Const DISK_SPACE_THRESHOLD As Long = 262144000 '250mb

#Region " Fields"
    ''' <summary>
    ''' Run a full sync of files every X hours
    ''' </summary>
    Public Property RunFullSyncFilesFrequency As TimeSpan = TimeSpan.FromHours(3)

    ''' <summary>
    ''' Run a full sync of database items every X hours
    ''' </summary>
    Public Property RunFullSyncDatabaseFrequency As TimeSpan = TimeSpan.FromHours(1)

    ''' <summary>
    ''' ObjectWatcher
    ''' </summary>
    Private ReadOnly _ObjectWatcher As New ObjectWatcher(Me)

    ''' <summary>
    ''' Cancellation token used to interrupt an ongoing sync when the user changes something that requires it
    ''' </summary>
    Private _cancellationToken As CancellationTokenSource

    ''' <summary>
    ''' What sync are we currently doing?
    ''' </summary>
    Private _syncType As CurrentSyncTypeEnum

    ''' <summary>
    ''' The list of items we are syncing now
    ''' </summary>
    Private _syncNowItems As New List(Of Integer)

    ''' <summary>
    ''' A list of media items that have been invalidated by a change or due to be interrupted
    ''' </summary>
    Private _invalidatedItems As New HashSet(Of Integer)

    ''' <summary>
    ''' This dictionary holds the name of the Sync groups that have changed and thus need to be re-synced
    ''' </summary>
    Protected _changedGroups As New Dictionary(Of String, MediaSyncGroupBase)

    ''' <summary>
    ''' The name of the Myriad database we last used, empty if none used since last start up of this sync
    ''' </summary>
    Private _lastUsedMyriadDatabaseName As String = ""

    ''' <summary>
    ''' The name of the Myriad Database currently in use by this sync (may be empty)
    ''' </summary>
    Private _CurrentMyriadDatabaseName As String = ""

    ''' <summary>
    ''' The date and time when the next check will take place
    ''' </summary>
    Private _nextCheckTime As DateTime

    ''' <summary>
    ''' Set when the system needs a sync
    ''' </summary>
    Private _doFullSyncDatabase As Boolean

    ''' <summary>
    ''' Set when the system needs a sync
    ''' </summary>
    Private _doFullSyncFiles As Boolean

    ''' <summary>
    ''' Backing fields for the properties below; the last-check and two full-sync times are loaded
    ''' from sync-database settings in StartupAsync, and their setters write them back only when the
    ''' value actually changes.
    ''' </summary>
    Private _LastCheckedDateUtc As DateTime
    Private _LastSyncedMediaId As Integer?
    ''' <summary>
    ''' Starts as NotInitialised and is moved by the loop to SyncInProgress while the t_media table
    ''' is being worked on, to SyncOK after a finished pass, and back to NotInitialised whenever a
    ''' pass is abandoned.
    ''' </summary>
    Private _SyncContentStatus As SyncContentStatusEnum = SyncContentStatusEnum.NotInitialised
    Private _LastFullFileSync As DateTime
    Private _LastFullDatabaseSync As DateTime
    ''' <summary>
    ''' Mirrors the result of the most recent CheckServerIsAvailable call; it is not persisted.
    ''' </summary>
    Private _ServerUnavailable As Boolean
#End Region

    ''' <summary>
    ''' Only stores the context and sets the base-class flags for user-requested and periodic syncs;
    ''' no timer or loop runs until StartupAsync is called.
    ''' </summary>
    Public Sub New(context As SyncAppContext)
        Me.Context = context
        CanUserSync = True
        HasPeriodicSync = True
    End Sub

#Region " Properties"

    ''' <summary>
    ''' Base folder location to read from
    ''' </summary>
    Public Overrides Property CachePath As String
        Get
            ' The path is always read live from the shared settings and the protected setter
            ' discards its value, so the cache location can only change through those settings;
            ' DiskHasFreeSpace takes its drive letter from the first character of this path.
            Return Me.Context.SharedSettings.FileLocations.LocalCache
        End Get
        Protected Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Date of last check for new media to sync
    ''' </summary>
    Public Overrides Property LastCheckedDateUtc As Date
        Get
            Return _LastCheckedDateUtc
        End Get
        Protected Set(value As Date)
            ' The equality test keeps an unchanged time from causing a settings write and a
            ' property notification on every pass.
            If _LastCheckedDateUtc.Equals(value) = False Then
                _LastCheckedDateUtc = value

                ' Stored in the date's default string form; StartupAsync reads it back with
                ' DateTime.TryParse and falls back to 1 January 1800 when that fails.
                MyBase.SyncEngine.SyncDatabase.WriteStringSetting("Sync.LastSyncDateUtc", _LastCheckedDateUtc.ToString)

                NotifyPropertyChanged("LastCheckedDateUtc")
            End If
        End Set
    End Property

    Public Overrides Property LastSyncedMediaId As Integer?
        Get
            Return _LastSyncedMediaId
        End Get
        Protected Set(value As Integer?)
            ' Equals on the nullable compares both the HasValue state and the value, so changing
            ' from Nothing to an id, or between ids, both count as a change.
            If _LastSyncedMediaId.Equals(value) = False Then
                _LastSyncedMediaId = value

                ' Only set from CheckAndSyncMediaIdAsync when an item needed at least one file
                ' action, so items found already up to date never overwrite it.
                MyBase.SyncEngine.SyncDatabase.WriteIntSetting("Sync.LastSyncedMediaId", _LastSyncedMediaId)

                NotifyPropertyChanged("LastSyncedMediaId")
            End If
        End Set
    End Property

    Public Property SyncContentStatus As SyncContentStatusEnum
        Get
            Return _SyncContentStatus
        End Get
        Set(value As SyncContentStatusEnum)
            ' Not persisted; only raises a notification when the status really changes.
            If _SyncContentStatus.Equals(value) = False Then
                _SyncContentStatus = value

                NotifyPropertyChanged("SyncContentStatus")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date and time of last full sync of files on server
    ''' </summary>
    Public Property LastFullFileSync As DateTime
        Get
            Return _LastFullFileSync
        End Get
        Set(value As DateTime)
            If _LastFullFileSync.Equals(value) = False Then
                _LastFullFileSync = value

                ' The DateTime is converted to a string implicitly for the setting; StartupAsync
                ' parses it back into _LastFullFileSync, and the loop adds
                ' RunFullSyncFilesFrequency to it to decide when a full file check is due.
                MyBase.SyncEngine.SyncDatabase.WriteStringSetting("Sync.LastFullFileSyncUtc", _LastFullFileSync)

                NotifyPropertyChanged("LastFullFileSync")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date and time of last full sync of database on server
    ''' </summary>
    Public Property LastFullDatabaseSync As DateTime
        Get
            Return _LastFullDatabaseSync
        End Get
        Set(value As DateTime)
            If _LastFullDatabaseSync.Equals(value) = False Then
                _LastFullDatabaseSync = value

                ' Persisted the same way as LastFullFileSync; the loop compares this time plus
                ' RunFullSyncDatabaseFrequency against the current UTC time to decide whether to
                ' re-read every configured group.
                MyBase.SyncEngine.SyncDatabase.WriteStringSetting("Sync.LastFullDatabaseSyncUtc", _LastFullDatabaseSync)

                NotifyPropertyChanged("LastFullDatabaseSync")
            End If
        End Set
    End Property

    ''' <summary>
    ''' If set to true Media Server communication has failed on the last attempt
    ''' </summary>
    Public Property ServerUnavailable As Boolean
        Get
            Return _ServerUnavailable
        End Get
        Set(value As Boolean)
            ' Set on every server check, so it returns to False as soon as a later connection
            ' succeeds.
            If _ServerUnavailable.Equals(value) = False Then
                _ServerUnavailable = value

                NotifyPropertyChanged("ServerUnavailable")
            End If
        End Set
    End Property

#End Region

#Region " Methods"

    ''' <summary>
    ''' Remove a changed group from the changed groups list
    ''' </summary>
    ''' <param name="group">The group to remove</param>
    Public Overrides Sub RemoveModifiedGroup(group As MediaSyncGroupBase)
        ' Groups are keyed by their GUID text, the same key AddModifiedGroupAsync uses; _lock is
        ' held so removal cannot interleave with GetGroups taking and clearing the dictionary.
        SyncLock _lock
            If _changedGroups.ContainsKey(group.GUID.ToString) Then
                _changedGroups.Remove(group.GUID.ToString)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' With AutoReset off the timer fires once per Start, so the handler restarts it after every
    ''' 250 ms tick to refresh the countdown, and the tick chain stops whenever a check falls due or
    ''' is running until the loop starts it again.
    ''' </summary>
    Private WithEvents _checkTimer As New Timers.Timer(250) With {.AutoReset = False}

    Private Sub _checkTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _checkTimer.Elapsed
        If Me.IsEnabled Then
            ' The remaining time is taken before the in-progress test; when a check is running the
            ' handler returns without restarting the timer, leaving the loop to restart it once
            ' the pass ends.
            Dim remaining As TimeSpan = _nextCheckTime - Date.Now
            If Me.CheckingInProgress Then Return

            ' The countdown shown to the user is the remaining time passed through RoundUpToSecond
            ' and then TrimmedTime with the minutes-and-seconds parts.
            Me.TimeToNextCheck = TrimmedTime(RoundUpToSecond(remaining), TrimTimeParts.LMinsSecs)

            ' Once the scheduled time is reached the timer is not restarted here; the loop sets a
            ' new _nextCheckTime and starts it again after the pass.
            If _nextCheckTime <= Date.Now Then
                If _checkTimer IsNot Nothing Then
                    _checkTimer.Stop()
                End If

                'Trigger the next sync check
                _doFullSyncDatabase = True

                ' A timer-triggered pass therefore re-reads every configured group, because the
                ' loop ORs _doFullSyncDatabase into its local flag whenever the pass is a
                ' whole-database one.
                _syncEvent.Set()
                Return
            End If

            _checkTimer.Start()
        End If
    End Sub


    ''' <summary>
    ''' Check that the sync location drive has free space
    ''' </summary>
    Private Function DiskHasFreeSpace() As Boolean
        ' Returns False when the check fails, which makes the loop abandon the pass; the 250 MB
        ' threshold is compared against the space available to the current user.
        EnterMethod2()
        DiskHasFreeSpace = False

        Try
            'Check that we have disk space available in the local sync path drive
            Dim driveName As String = CachePath.Substring(0, 1).ToUpper & ":"
            Dim driveInfo As New DriveInfo(driveName)

            If driveInfo.AvailableFreeSpace < DISK_SPACE_THRESHOLD Then
                Dim msg As String = String.Format(PlayoutStringResources.LocalDriveValueIsRunningLowOnSpaceText, driveName)
                AddToLog(msg, True)
                Context.Notify(msg, ToastIconTypeEnum.Warning, True)
            Else
                ' Calls Notify with no message and no icon when space is adequate, the counterpart
                ' of the warning call above.
                Context.Notify(Nothing, ToastIconTypeEnum.None, False)

                DiskHasFreeSpace = True
            End If
        Catch ex As Exception
            ' Any failure, including an unusable drive name, is reported as an error and counts as
            ' no free space.
            Dim msg As String = String.Format(SyncResources.CouldNotCheckLocalSyncLocationValueForAvailableDiskSpaceText, CachePath) & ex.Message
            AddToLog(msg, True)
            Context.Notify(msg, ToastIconTypeEnum.Error, True)
        End Try
        ExitMethod2()
        Return DiskHasFreeSpace
    End Function

    ''' <summary>
    ''' Sets both full-sync flags so the next whole-database pass reads all configured groups and
    ''' re-copies items already marked InSync; the flags stay set until such a pass completes.
    ''' </summary>
    Public Overrides Sub ExecuteCheckNow()
        EnterMethod2()

        _doFullSyncDatabase = True
        _doFullSyncFiles = True

        ' Only wakes the loop; if a pass is running the signal stays set and another pass starts
        ' as soon as the current one finishes.
        _syncEvent.Set()

        ExitMethod2()
    End Sub

    ''' <summary>
    ''' Get the groups that have been modified
    ''' </summary>
    Private Function GetGroups() As List(Of MediaSyncGroupBase)
        ' Takes a snapshot of the changed groups and clears the dictionary under the same lock, so
        ' a group reported after this point is kept for the following pass rather than lost.
        SyncLock _lock
            Dim q As New List(Of MediaSyncGroupBase)
            For Each key In _changedGroups.Keys
                q.Add(_changedGroups(key))
            Next
            GetGroups = q
            _changedGroups.Clear()
        End SyncLock
    End Function

    ''' <summary>
    ''' Method to sync a particular MediaId, poll the calling method to get a result
    ''' </summary>
    ''' <param name="mediaId">The media item to sync</param>
    ''' <returns>False if the sync couldn't be started</returns>
    Public Overrides Function SyncItemNow(mediaId As Integer) As Boolean
        ' A media id already waiting is ignored, so repeated requests do not restart the pass; the
        ' method returns True in both cases because the work is only queued here.
        SyncLock _lock
            If _syncNowItems.Contains(mediaId) = False Then
                _syncNowItems.Add(mediaId)

                ' Cancelling the running pass's token makes the loop stop after its current item;
                ' the still-set event then starts a pass that handles only the requested items.
                If _syncType <> CurrentSyncTypeEnum.None Then
                    'Interrupt the Current sync
                    _cancellationToken?.Cancel()
                End If

                _syncType = CurrentSyncTypeEnum.SpecificItemsOnly

                _syncEvent.Set()
            End If
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Specified Media is about to be deleted
    ''' </summary>
    ''' <param name="mediaId">The media item</param>
    Public Overrides Sub AddInvalidatedItem(mediaId As Integer)
        ' _invalidatedItems is locked on itself rather than _lock; ids in it are skipped by the
        ' reconciliation loop until RemoveInvalidatedItem takes them out.
        SyncLock _invalidatedItems
            If Not _invalidatedItems.Contains(mediaId) Then _invalidatedItems.Add(mediaId)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Specified Media has been deleted
    ''' </summary>
    ''' <param name="mediaId">The media item</param>
    Public Overrides Sub RemoveInvalidatedItem(mediaId As Integer)
        SyncLock _invalidatedItems
            _invalidatedItems.Remove(mediaId)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Estimates the time left by scaling the elapsed time by the ratio of items left to items
    ''' done: 30 s spent after item 10 of 40 gives 30 × 30 / 10 = 90 s; callers pass a 1-based
    ''' index, so the division is never by zero.
    ''' </summary>
    Private Sub UpdateTimeRemaining(startTime As DateTime, itemIndex As Integer, itemCount As Integer)
        ' The Static local is kept between calls, which limits the estimate to one refresh per
        ' second across all callers in this class.
        Static lastTimeRemainingUpdatedUtc As Date = Now

        If lastTimeRemainingUpdatedUtc + TimeSpan.FromSeconds(1) < Now Then
            Dim timeProcessed As Long = (Now - startTime).Ticks

            Dim remainingTicks As Double = timeProcessed * ((itemCount - itemIndex) / itemIndex)

            TimeRemaining = RoundUpToSecond(TimeSpan.FromTicks(CLng(remainingTicks))).ToString

            lastTimeRemainingUpdatedUtc = Now
        End If
    End Sub

    ''' <summary>
    ''' Delete all media items that are valid locally but are marked to require deleting
    ''' </summary>
    ''' <param name="localData">The local sync table</param>
    ''' <param name="adapter">The adapter used to write the table back</param>
    Private Sub DeleteMediaItems(ByRef localData As DataTable, ByRef adapter As SQLite.SQLiteDataAdapter)
        ' Works only on rows whose Status is MarkedForDeletion; rows keep that status and are
        ' retried on a later pass whenever any of their files cannot be deleted.
        If localData Is Nothing OrElse adapter Is Nothing Then Return

        EnterMethod2()
        Try
            Dim mediaToDelete As List(Of DataRow) = localData.AsEnumerable.Where(Function(d) d.Item("Status") = ItemSyncStatusEnum.MarkedForDeletion).ToList

            Dim startTime As DateTime = DateTime.Now

            ' Walks the list backwards; progress is computed from Count - i, so with 4 rows i = 3
            ' shows 25% and i = 0 shows 100%.
            For i As Integer = mediaToDelete.Count - 1 To 0 Step -1
                Dim item As DataRow = mediaToDelete(i)

                ' When the local database no longer treats the id as valid, only the tracking row
                ' is removed and no files are touched.
                If Not MyBase.SyncEngine.LocalMyriadDatabase.Media.IsMediaIdValid(item.Item("MediaId")) Then
                    item.Delete()
                    ' Each Update writes every pending change in the table with the adapter's
                    ' current commands, so progress is saved row by row and survives an
                    ' interrupted run.
                    adapter.Update(localData)
                Else
                    CurrentProgress.CurrentActionCaption = String.Format(SyncResources.DeletingMediaValueText, item.Item("MediaId"))
                    TotalProgress.CurrentActionProgress = ((mediaToDelete.Count - i) / mediaToDelete.Count) * 100

                    'Get all files relating to MediaId
                    Dim localFiles As List(Of String) = MyBase.SyncEngine.LocalMyriadDatabase.Media.GetMediaItemFiles(item.Item("MediaId"), LocationTypeEnum.Local, True)

                    ' The row is removed only when every existing local file was deleted; a file
                    ' that was already missing counts as done.
                    Dim allOk As Boolean = True

                    For Each localfile As String In localFiles
                        If localfile.CheckFileExists Then
                            Try
                                localfile.DFSDelete()
                            Catch ex As Exception
                                allOk = False
                            End Try
                        End If
                    Next

                    If allOk Then
                        LocalDeletionCount += 1
                        AddToLog(String.Format(SyncResources.DeletedMediaValueText, item.Item("MediaId")), True)

                        item.Delete()
                        adapter.Update(localData)
                    End If

                    ' Stops between items when the provider is no longer Started; the remaining
                    ' rows keep MarkedForDeletion for the next run.
                    If Me.Status <> SyncProviderStatusEnum.Started Then Exit For

                    UpdateTimeRemaining(startTime, mediaToDelete.Count - i, mediaToDelete.Count)
                End If
            Next
        Catch ex As Exception
            AppendException2(ex)
        Finally
            ExitMethod2()
        End Try
    End Sub

    Public Overrides ReadOnly Property ProviderType As SyncProvidersEnum = SyncProvidersEnum.LocalCache

    ''' <summary>
    ''' The base Dispose(True) runs first, and the timer is disposed only if disposedValue is still
    ''' False after that call; finalisation is then suppressed.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose(True)

        If disposedValue = False Then
            If _checkTimer IsNot Nothing Then _checkTimer.Dispose()
        End If

        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Message Handler"
    ''' <summary>
    ''' Triggered when the media of a sync group has changed
    ''' </summary>
    ''' <param name="group">The group that changed</param>
    Public Async Sub OnMyriadMediaChanged(group As MediaSyncGroupBase) Implements IMediaSyncGroupCallback.OnMyriadMediaChanged
        ' Async Sub lets the callback interface return straight away; the work is done by
        ' AddModifiedGroupAsync.
        Await AddModifiedGroupAsync(group)
    End Sub

    ''' <summary>
    ''' Add a changed group to the list of groups to re-sync and trigger a check
    ''' </summary>
    ''' <param name="item">The group that changed</param>
    Friend Overrides Async Function AddModifiedGroupAsync(item As MediaSyncGroupBase) As Task
        ' Awaiting a completed task lets the method satisfy the async signature while the rest of
        ' its body runs synchronously on the caller's thread.
        Await Task.CompletedTask

        EnterMethod2(___BRDebug.DebugMode, String.Format("Sync Group: {0} has detected changes", item.Description))

        ' A group already waiting is neither added again nor has IncrementChange called twice, but
        ' the event is set either way so the loop wakes; the group is only used when the next pass
        ' is incremental.
        SyncLock _lock
            If Not _changedGroups.ContainsKey(item.GUID.ToString) Then
                _changedGroups.Add(item.GUID.ToString, item)
                item.IncrementChange()
            End If

            _syncEvent.Set()
        End SyncLock

        ExitMethod2()
    End Function
#End Region

#Region " ISyncProvider"

    ''' <summary>
    ''' Start running this provider
    ''' </summary>
    Public Overrides Async Function StartupAsync() As Task
        ' A second call while running is ignored.
        If _isRunning Then Return

        Await MyBase.StartupAsync

        Me.CurrentProgress.CurrentActionCaption = "Ready"

        Dim tmpDateUtc As DateTime
        ' A missing or unreadable time falls back to 1 January 1800, so the stored time plus the
        ' full-sync frequency is already past and the first pass performs full file and database
        ' syncs.
        If DateTime.TryParse(Me.SyncEngine.SyncDatabase.ReadStringSetting("Sync.LastSyncDateUtc"), tmpDateUtc) Then
            _LastCheckedDateUtc = tmpDateUtc
        Else
            _LastCheckedDateUtc = New Date(1800, 1, 1)
        End If

        If DateTime.TryParse(Me.SyncEngine.SyncDatabase.ReadStringSetting("Sync.LastFullFileSyncUtc"), tmpDateUtc) Then
            _LastFullFileSync = tmpDateUtc
        Else
            _LastFullFileSync = New Date(1800, 1, 1)
        End If

        If DateTime.TryParse(Me.SyncEngine.SyncDatabase.ReadStringSetting("Sync.LastFullDatabaseSyncUtc"), tmpDateUtc) Then
            _LastFullDatabaseSync = tmpDateUtc
        Else
            _LastFullDatabaseSync = New Date(1800, 1, 1)
        End If

        Me.TimeToNextCheck = TrimmedTime(Me.Settings.CheckInterval, TrimTimeParts.LMinsSecs)

        Me.Logging.SetupLogging(SyncAppContext.Current.LoggingBasePath, "MediaSync", AppLog.FileFlags.MediaSync Or AppLog.FileFlags.MainLog, True)

        ' The remembered database name is compared with the open database's name at the start of
        ' the loop to decide whether everything must be re-synced.
        _lastUsedMyriadDatabaseName = MyBase.SyncEngine.SyncDatabase.ReadStringSetting("MyriadDatabase.LastOpened")
        _doFullSyncDatabase = True

        _isRunning = True

        ' Status must be Started before the loop begins, because the loop leaves as soon as it
        ' sees any other status.
        Me.Status = SyncProviderStatusEnum.Started

        ' The returned task is not kept; since CheckForMediaToSyncAsync is an Async Sub, the task
        ' completes at its first unfinished Await while the loop carries on by itself.
        Task.Factory.StartNew(New Action(AddressOf CheckForMediaToSyncAsync), TaskCreationOptions.LongRunning)

        ' The first countdown is one CheckInterval from now, although the loop also sets the event
        ' itself and runs a pass straight away.
        _nextCheckTime = Now + Me.Settings.CheckInterval
        _checkTimer.Start()

        MyBase.RaiseStarted()

        ExitMethod2()
    End Function

    ''' <summary>
    ''' Stop running this provider
    ''' </summary>
    Public Overrides Async Function ShutdownAsync() As Task
        ' Calling it when not running does nothing.
        If _isRunning = False Then Return

        Me.CurrentProgress.CurrentActionCaption = GeneralResources.ClosingText

        Await MyBase.ShutdownAsync

        EnterMethod2()

        ' The countdown is stopped before the status changes so the timer handler cannot schedule
        ' another pass during shutdown.
        If _checkTimer IsNot Nothing Then _checkTimer.Stop()

        'Store details of the currently loaded Myriad database
        _lastUsedMyriadDatabaseName = MyBase.SyncEngine.MyriadDatabase?.DatabaseName

        Me.SyncEngine.SyncDatabase.WriteStringSetting("MyriadDatabase.LastOpened", Me._lastUsedMyriadDatabaseName)

        Await SaveSettingsAsync()

        Me.CurrentProgress.CurrentActionCaption = GeneralResources.StoppedText
        Me.CurrentProgress.CurrentActionProgress = 0
        Me.TotalProgress.CurrentActionProgress = 0

        'Tell the thread to end
        Me.Status = SyncProviderStatusEnum.Stopped

        Me.TimeToNextCheck = "--:--"

        _syncEvent?.Set()

        ' Blocks the calling thread until _syncTask finishes, when one exists.
        If _syncTask IsNot Nothing Then
            _syncTask.Wait()
        End If

        If _cts IsNot Nothing Then
            _cts.Dispose()
            _cts = Nothing
        End If

        _isEnabled = False
        MyBase.NotifyPropertyChanged("IsEnabled")

        MyBase.RaiseStopped()

        ExitMethod2()
    End Function

    ''' <summary>
    ''' Open the Myriad database and register this system on it
    ''' </summary>
    Public Async Function OpenMyriadDatabaseAsync() As Task
        ' Does nothing when a server database is already open; otherwise opens the configured
        ' initial database with the shared SQL connection string.
        If Me.SyncEngine.MyriadDatabase Is Nothing Then
            EnterMethod2(, String.Format("No Myriad database - attempting to open {0}", Context.PlayoutSettings.Startup.InitialDatabase))
            Dim database As New MyriadDatabase(Nothing, SyncAppContext.Current.SharedSettings.FileLocations, SyncAppContext.Current.DirectoryDatabase)
            If Await database.OpenDatabaseAsync(Context.PlayoutSettings.Startup.InitialDatabase, Context.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, True)) = False Then
                'Couldn't find valid database
                AddToLog(String.Format(PlayoutStringResources.FailedToOpenMyriadDatabaseValueText, Context.PlayoutSettings.Startup.InitialDatabase), True)
            Else
                Append2(, String.Format("Opened Myriad Database {0}", Context.PlayoutSettings.Startup.InitialDatabase))

                'Register this System onto the current database
                Dim registerParams As New RegisterLocationParams(Environment.MachineName, LocationInfo.SoftwareTypeEnum.MyriadLocalSync, GetApplicationInformationalVersion(True), Nothing, Nothing)
                ' Registers this machine name, software type and version as a location on the
                ' server database.
                Dim getLocationIdRes = Await database.RegisterLocationAsync(registerParams)

                ' The VB string comparison treats Nothing as empty, so registration counts as
                ' failed only when a non-empty failure or exception message comes back.
                If getLocationIdRes.FailOrExceptionMessage > "" Then
                    AddToLog(String.Format(PlayoutStringResources.FailedToGetLocationIDFromTheMyriadDatabaseValueText, getLocationIdRes.ToString), True)
                Else
                    database.LocationId = getLocationIdRes.Result

                    Context.SharedSettings.LocationId = getLocationIdRes.Result

                    ' The database is handed to the engine only after registration succeeds, so
                    ' any failure leaves SyncEngine.MyriadDatabase as Nothing and the loop
                    ' abandons the pass and retries on the next signal.
                    Me.Context.SyncEngine.MyriadDatabase = database
                End If
            End If

            ExitMethod2()
        End If
    End Function

    ''' <summary>
    ''' Checks we can reach the SQL server holding the Myriad Database
    ''' </summary>
    Private Async Function CheckServerIsAvailable() As Task(Of Boolean)
        ' Tests the server by opening and closing one SQL connection with a 5-second timeout; any
        ' exception, including one from a missing database object, counts as unavailable.
        EnterMethod2()
        Dim serverGood As Boolean

        Try
            ' The builder keeps the shared connection settings but points the catalog at the open
            ' database, so the check covers that database as well as the server.
            Dim sql As New SqlClient.SqlConnectionStringBuilder(MyBase.SyncEngine.MyriadDatabase.FileLocations.SqlConnectionSettings.ConnectionString) With {.InitialCatalog = MyBase.SyncEngine.MyriadDatabase.DatabaseName, .ConnectTimeout = 5}
            Using sqlConn As New SqlClient.SqlConnection(sql.ToString)
                Await sqlConn.OpenAsync
            End Using
            serverGood = True
        Catch ex As Exception
            'serverGood stays false
            AppendException2(ex)
        End Try

        ' Updated on every call, so a later success clears the flag and a failure also raises a
        ' warning notification.
        ServerUnavailable = Not serverGood

        If Not serverGood Then
            Dim msg As String = PlayoutStringResources.MyriadServerUnavailableFurtherAttemptsToSyncWillContinueText
            AddToLog(msg, True)

            Me.Context.Notify(msg, ToastIconTypeEnum.Warning, True)
        End If

        ExitMethod2()

        Return serverGood
    End Function

    ''' <summary>
    ''' Check the sync database to see if there are any media files needing a sync (from the Sync Provider)
    ''' </summary>
    Private Async Sub CheckForMediaToSyncAsync()
        ' Runs for the lifetime of the provider: the inner While handles one pass per signal and
        ' is left with Exit While whenever a pass must be abandoned; the outer loop then tidies up
        ' and waits again while the status is Started.
        EnterMethod2()

        ' Setting the event before the first wait makes a pass run as soon as the provider starts.
        _syncEvent.Set()

        Dim allServerMedia As New List(Of MediaItemModifiedInfo)

        ' Both full syncs are forced when the remembered database name differs, ignoring case,
        ' from the name of the database open at this moment; these locals carry over from one pass
        ' to the next.
        Dim doFullSyncDatabase As Boolean = String.Compare(_lastUsedMyriadDatabaseName, Me.SyncEngine.MyriadDatabase?.DatabaseName, True) <> 0
        Dim doFullSyncFiles As Boolean = String.Compare(_lastUsedMyriadDatabaseName, Me.SyncEngine.MyriadDatabase?.DatabaseName, True) <> 0

        Dim checkTimeUtc As Date
        Dim syncCompleted As Boolean

        Do
            While True
                ' Reset at the start of each pass, so it is only True after a pass has run to its
                ' end.
                syncCompleted = False

                CurrentProgress.CurrentActionCaption = GeneralResources.ReadyFullStopText
                CurrentProgress.CurrentActionProgress = 0
                TotalProgress.CurrentActionProgress = 0

                ' The Reset right after Wait consumes the signal; any Set made during a pass stays
                ' in place and triggers the next pass immediately.
                _syncEvent.Wait()
                _syncEvent.Reset()

                'Stop the timer so that the Next Check countdown doesn't continue while we are in the middle of a check
                _checkTimer.Stop()

                ' This is how shutdown reaches the loop: ShutdownAsync sets Stopped and then sets
                ' the event.
                If Me.Status <> SyncProviderStatusEnum.Started Then Exit While

                SyncLock _lock
                    ' A signal without a specific request, such as from the timer or a group
                    ' change, becomes a whole-database pass.
                    If _syncType = CurrentSyncTypeEnum.None Then
                        _syncType = CurrentSyncTypeEnum.WholeDatabase
                    End If
                End SyncLock

                'Open the Myriad database ready to use
                Me.CurrentProgress.CurrentActionCaption = GeneralResources.CheckingEllipsisText

                Await OpenMyriadDatabaseAsync()

                ' Without a server database nothing can be read, so the pass is abandoned and
                ' retried on the next signal.
                If Me.SyncEngine.MyriadDatabase Is Nothing Then
                    'We should have the database ready here
                    Me.SyncContentStatus = SyncContentStatusEnum.NotInitialised
                    Exit While
                End If

                Me.TimeRemaining = ""
                ' While this is True the timer handler returns early and the countdown stays
                ' frozen.
                Me.CheckingInProgress = True

                Me.TimeToNextCheck = GeneralResources.NowText

                'Check that the server is available
                If Await CheckServerIsAvailable() = False Then
                    Me.SyncContentStatus = SyncContentStatusEnum.NotInitialised
                    Exit While
                End If

                'Ensure that there is space available on the sync drive
                If DiskHasFreeSpace() = False Then
                    Me.SyncContentStatus = SyncContentStatusEnum.NotInitialised
                    Exit While
                End If

                ' A fresh token is made only when none exists or the last one was cancelled, so a
                ' cancel from SyncItemNow ends just the pass in progress.
                If _cancellationToken Is Nothing OrElse _cancellationToken.IsCancellationRequested Then
                    SyncLock _lock
                        _cancellationToken = New CancellationTokenSource
                    End SyncLock
                End If

                'Now we know the server is alive check if we need to do a copy of the database backups
                If Me.Settings.TransferDBBackups AndAlso
                   Now.ToUniversalTime - _lastTransferDBBackupsUtc >= TimeSpan.FromMinutes(Me.Settings.TransferDBBackupsMins) Then

                    ' The time is stored before copying, so a failed copy is not retried until the
                    ' next interval.
                    _lastTransferDBBackupsUtc = Now.ToUniversalTime

                    Await SyncDatabaseBackupsAsync()
                End If

                'Set the time of check so we can set the last check time of all the synced items
                checkTimeUtc = DateTime.UtcNow

                If _syncType = CurrentSyncTypeEnum.WholeDatabase Then
                    ' Full checks are considered only for whole-database passes; a full file check
                    ' runs when forced, requested, or when the last one plus
                    ' RunFullSyncFilesFrequency is in the past, for example last at 09:00 UTC with
                    ' 3 hours due after 12:00 UTC.
                    doFullSyncFiles = doFullSyncFiles OrElse _doFullSyncFiles Or LastFullFileSync + Me.RunFullSyncFilesFrequency < Date.UtcNow
                    doFullSyncDatabase = doFullSyncDatabase OrElse _doFullSyncDatabase Or LastFullDatabaseSync + Me.RunFullSyncDatabaseFrequency < Date.UtcNow
                End If

                allServerMedia.Clear()
                Dim changedGroups As New List(Of MediaSyncGroupBase)

                If _syncType = CurrentSyncTypeEnum.WholeDatabase Then
                    If doFullSyncDatabase Then
                        ' A full database pass uses every configured group; otherwise only the
                        ' groups reported as changed, which GetGroups also clears.
                        changedGroups = Me.Settings.MediaSyncItems
                    Else
                        changedGroups = GetGroups()
                    End If

                    'Get a list of all the items of the groups
                    For Each group As MediaSyncGroupBase In changedGroups
                        Try
                            ' True is passed only when neither full sync is due, asking each group
                            ' for its incremental list; any group failing abandons the whole pass.
                            Dim allServerGroupMedia As List(Of MediaItemModifiedInfo) = Await group.GetMediaItemsAsync((Not doFullSyncDatabase) And (Not doFullSyncFiles))
                            allServerMedia.AddRange(allServerGroupMedia)
                        Catch ex As Exception
                            AddToLog(String.Format(SyncResources.FailedToReadMediaToSync, ex.Message), True)
                            Exit While
                        End Try
                    Next

                    'Remove duplicate records as multiple sync groups can use the same path
                    allServerMedia = allServerMedia.Distinct.ToList
                Else
                    ' The requested ids become entries carrying only a MediaId, taken under the
                    ' lock because SyncItemNow adds to the same list.
                    Dim syncNowMedia As New List(Of MediaItemModifiedInfo)
                    SyncLock _lock
                        For Each mediaId In _syncNowItems
                            syncNowMedia.Add(New MediaItemModifiedInfo With {.MediaId = mediaId})
                        Next
                    End SyncLock

                    allServerMedia = syncNowMedia

                    'When we have a single item to sync ensure the sync process starts on it
                    doFullSyncFiles = True
                End If

                'Open the Sync Database so we can access the mediasync table
                Using sqlConn As SQLite.SQLiteConnection = Await MyBase.SyncEngine.SyncDatabase.OpenConnectionAsync

                    ' Set once the sync database is open and before any row is changed.
                    Me.SyncContentStatus = SyncContentStatusEnum.SyncInProgress

                    ' Only rows for standard-quality audio, part 0, are loaded, which is exactly
                    ' the kind of row this provider inserts, so there is one row per media id.
                    Using cmdMedia As New SQLite.SQLiteCommand("SELECT * FROM [t_media] WHERE [FilePart] = @FilePart AND [FileQuality] = @FileQuality AND [FileType] = @FileType", sqlConn)
                        cmdMedia.Parameters.AddWithValue("@FilePart", 0)
                        cmdMedia.Parameters.AddWithValue("@FileQuality", FileQualityEnum.StandardQuality)
                        cmdMedia.Parameters.AddWithValue("@FileType", FileTypeEnum.AudioFile)

                        Using adapter As New SQLite.SQLiteDataAdapter
                            adapter.SelectCommand = cmdMedia

                            ' The commands are built by hand; CheckDeletedMediaAsync and
                            ' CheckAndSyncMediaIdAsync rewrite UpdateCommand.CommandText before
                            ' calling Update, and that text is applied to every modified row in
                            ' the table at that moment.
                            adapter.UpdateCommand = sqlConn.CreateCommand
                            adapter.InsertCommand = sqlConn.CreateCommand
                            adapter.DeleteCommand = sqlConn.CreateCommand

                            adapter.UpdateCommand.CommandText = "UPDATE [t_media] SET [Status] = @Status, [LastCheckedUtc] = @LastCheckedUtc WHERE [MediaId] = @MediaId"

                            ' The parameter set covers every column that any of the UPDATE texts
                            ' used in this file refers to, so the text can change without
                            ' rebuilding the parameters.
                            With adapter.UpdateCommand.Parameters
                                .Add("@MediaId", DbType.Int32, 0, "MediaId")

                                .Add("@Filename", DbType.String, 0, "Filename")

                                .Add("@LastCheckedUtc", DbType.String, 0, "LastCheckedUtc")
                                .Add("@LastSyncedUtc", DbType.String, 0, "LastSyncedUtc")
                                .Add("@FilePart", DbType.Int32, 0, "FilePart")
                                .Add("@FileQuality", DbType.Int32, 0, "FileQuality")
                                .Add("@FileType", DbType.Int32, 0, "FileType")
                                .Add("@Status", DbType.Int32, 0, "Status")
                                .Add("@Priority", DbType.Int32, 0, "Priority")
                            End With

                            ' A new row is inserted with just these columns the first time any
                            ' Update runs after it is added.
                            adapter.InsertCommand.CommandText = "INSERT INTO [t_media] ([MediaId],[FileType],[FileQuality],[FilePart],[Status],[Priority]) VALUES (@MediaId,@FileType,@FileQuality,@FilePart,@Status,@Priority)"

                            With adapter.InsertCommand.Parameters
                                .Add("@MediaId", DbType.Int32, 0, "MediaId")
                                .Add("@FileType", DbType.Int32, 0, "FileType")
                                .Add("@FileQuality", DbType.Int32, 0, "FileQuality")
                                .Add("@FilePart", DbType.Int32, 0, "FilePart")
                                .Add("@Status", DbType.Int32, 0, "Status")
                                .Add("@Priority", DbType.Int32, 0, "Priority")
                            End With

                            ' The command builder is used only to generate the DELETE for rows
                            ' removed by DeleteMediaItems.
                            Using cb As New SQLite.SQLiteCommandBuilder(adapter)
                                adapter.DeleteCommand = cb.GetDeleteCommand

                                'This table will hold all data from our database for us to work with for syncing
                                Using dt As New DataTable
                                    ' The whole filtered table is loaded into memory once per pass
                                    ' and all later changes go through this DataTable.
                                    adapter.Fill(dt)

                                    'Cycle through server data and compare modified dates and check exists locally
                                    Dim startTime As Date = DateTime.Now
                                    ' Items are walked from the end of the list; progress is
                                    ' reported from Count - i, so it still rises from 1% to 100%.
                                    For i As Integer = allServerMedia.Count - 1 To 0 Step -1

                                        Dim serverItem As MediaItemModifiedInfo = allServerMedia(i)

                                        'Check if the item exists in our databaseTable or add it to it
                                        Dim mediaItem As DataRow
                                        Dim syncThisMediaFile As Boolean = True

                                        Dim mediaRows As DataRow() = dt.[Select](String.Format("MediaId = {0}", serverItem.MediaId))
                                        ' An id not yet tracked gets a new Pending row; it stays
                                        ' in memory until the next adapter.Update writes it.
                                        If mediaRows.Count = 0 Then
                                            'If the row doesn't exist we must add it to the local database
                                            mediaItem = dt.NewRow
                                            mediaItem("MediaId") = serverItem.MediaId

                                            'These are a minimum that our queries require
                                            mediaItem("FileType") = CInt(FileTypeEnum.AudioFile)
                                            mediaItem("FileQuality") = CInt(FileQualityEnum.StandardQuality)
                                            mediaItem("FilePart") = 0

                                            mediaItem("Status") = CInt(ItemSyncStatusEnum.Pending)
                                            mediaItem("Priority") = 0

                                            'Add the newly added row to the table
                                            dt.Rows.Add(mediaItem)
                                        Else
                                            'Get the pre-existing row from the database table
                                            mediaItem = mediaRows(0)

                                            ' A row with no status is treated as Pending so the
                                            ' cases below can handle it.
                                            If IsDBNull(mediaItem("Status")) Then
                                                mediaItem("Status") = ItemSyncStatusEnum.Pending
                                                mediaItem("LastCheckedUtc") = DateTime.UtcNow
                                            End If

                                            ' Items found on the server again leave both deletion
                                            ' states and become Pending; Pending stays as it is;
                                            ' Syncing means an earlier sync was cut off and
                                            ' becomes Pending; InSync is handled below.
                                            Select Case mediaItem("Status")
                                                Case ItemSyncStatusEnum.MarkedForDeletion
                                                    mediaItem("Status") = ItemSyncStatusEnum.Pending
                                                    mediaItem("LastCheckedUtc") = DateTime.UtcNow

                                                    AddToLog(String.Format(SyncResources.UnmarkedMediaValueForDeletionText, mediaItem("MediaId")), True)

                                                Case ItemSyncStatusEnum.MarkedForDeletionInEx
                                                    mediaItem("Status") = ItemSyncStatusEnum.Pending
                                                    mediaItem("LastCheckedUtc") = DateTime.UtcNow

                                                    AddToLog(String.Format(SyncResources.UnmarkedMediaValueForDeletionText, mediaItem("MediaId")), True)

                                                Case ItemSyncStatusEnum.Pending

                                                Case ItemSyncStatusEnum.InSync
                                                    ' An InSync item is re-synced when it was never
                                                    ' synced or the server changed it at or after the
                                                    ' last sync: synced at 10:00 and modified at 10:05
                                                    ' becomes Pending; modified at 09:00 is skipped
                                                    ' unless a full file check is running.
                                                    If IsDBNull(mediaItem("LastSyncedUtc")) OrElse
                                                        mediaItem("LastSyncedUtc") <= serverItem.LastModifiedUtc Then
                                                        'Force a sync on the media item to see if it is up to date
                                                        mediaItem("Status") = ItemSyncStatusEnum.Pending
                                                        mediaItem("LastCheckedUtc") = DateTime.UtcNow
                                                    Else
                                                        syncThisMediaFile = doFullSyncFiles
                                                    End If

                                                Case ItemSyncStatusEnum.Syncing
                                                    'A previous sync was interrupted so sync it again
                                                    mediaItem("Status") = ItemSyncStatusEnum.Pending
                                                    mediaItem("LastCheckedUtc") = DateTime.UtcNow
                                            End Select
                                        End If

                                        ' Items reported through AddInvalidatedItem are never
                                        ' synced, whatever their status.
                                        syncThisMediaFile = syncThisMediaFile AndAlso Not _invalidatedItems.Contains(mediaItem("MediaId"))

                                        'We are syncing now so it no longer needs a sync on request
                                        SyncLock _lock
                                            ' The id is removed from the sync-now list whether or
                                            ' not it is synced here, so each request is consumed
                                            ' by the first pass that reaches it.
                                            _syncNowItems.Remove(mediaItem("MediaId"))
                                        End SyncLock

                                        If syncThisMediaFile Then
                                            'Check and sync the files of this media item
                                            Try
                                                ' A False result abandons a specific-items pass but
                                                ' only skips the item in a whole-database pass.
                                                If Await CheckAndSyncMediaIdAsync(mediaItem, adapter, dt, _cancellationToken.Token) = False Then
                                                    If _syncType = CurrentSyncTypeEnum.SpecificItemsOnly Then
                                                        Me.SyncContentStatus = SyncContentStatusEnum.NotInitialised
                                                        Exit While
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' Any exception, including the IOException
                                                ' CheckAndSyncMediaIdAsync throws when the server is
                                                ' unreachable, abandons the whole pass.
                                                Me.SyncContentStatus = SyncContentStatusEnum.NotInitialised

                                                Exit While
                                            End Try
                                        End If

                                        ' Checked after each item, so a cancel from SyncItemNow
                                        ' takes effect once the current item is finished.
                                        If _cancellationToken.IsCancellationRequested Then
                                            Exit While
                                        End If

                                        If Me.Status <> SyncProviderStatusEnum.Started Then Exit While

                                        ' ToRange keeps the figure between 1 and 100.
                                        TotalProgress.CurrentActionProgress = ToRange(((allServerMedia.Count - i) / allServerMedia.Count) * 100, 1, 100)

                                        UpdateTimeRemaining(startTime, allServerMedia.Count - i, allServerMedia.Count)
                                    Next

                                    ' Deletion handling runs only when remote deletions are not
                                    ' kept; CheckDeletedMediaAsync also returns early under the
                                    ' same setting.
                                    If Me.Settings.KeepDeletedRemoteItems = False Then
                                        'Delete local media if not on the server list any more
                                        Dim allServerGroupMediaPlusMarkedForDeletion As New List(Of MediaItemModifiedInfo)
                                        Try
                                            For Each group As MediaSyncGroupBase In changedGroups
                                                ' Every item of the groups used in this pass is read
                                                ' again, not just modified ones, so the deletion
                                                ' check compares against the complete membership; a
                                                ' specific-items pass has no groups here.
                                                Dim items = Await group.GetMediaItemsAsync(False)
                                                allServerGroupMediaPlusMarkedForDeletion.AddRange(items)
                                            Next
                                        Catch ex As Exception
                                            AddToLog(String.Format(SyncResources.FailedToReadMediaToSync, ex.Message), True)
                                            Me.SyncContentStatus = SyncContentStatusEnum.NotInitialised
                                            Exit While
                                        End Try

                                        ' In a full database pass the check compares local rows
                                        ' against all group items; otherwise it uses the server's
                                        ' list of deleted items.
                                        Await CheckDeletedMediaAsync(dt, adapter, doFullSyncDatabase, allServerGroupMediaPlusMarkedForDeletion)

                                        ' Files are only removed when the current minute of the
                                        ' hour is 12 or later: a pass at 10:05 skips this step and
                                        ' one at 10:15 runs it.
                                        If Now.Minute >= 12 Then
                                            DeleteMediaItems(dt, adapter)
                                        End If
                                    End If
                                End Using
                            End Using
                        End Using
                    End Using
                End Using

                'Set the last date browsed so that we save the state for the next sync
                For Each group As MediaSyncGroupBase In Me.Settings.MediaSyncItems
                    group.LastSyncDateUtc = checkTimeUtc
                    If group.IsInitialised = False Then group.Initialise(Me)
                Next

                Me.LastCheckedDateUtc = checkTimeUtc

                If doFullSyncFiles Then
                    Me.LastFullFileSync = checkTimeUtc
                End If

                If doFullSyncDatabase Then
                    Me.LastFullDatabaseSync = checkTimeUtc
                End If

                Me.SyncContentStatus = SyncContentStatusEnum.SyncOK
                Me.CheckingInProgress = False

                'Retain the name of the current database
                _lastUsedMyriadDatabaseName = Me.SyncEngine.MyriadDatabase.DatabaseName

                syncCompleted = True

                ' After a specific-items pass the event is set again, so a whole-database pass
                ' follows at once with the full-sync flags left as they were.
                If Me._syncType = CurrentSyncTypeEnum.SpecificItemsOnly Then
                    'We have synced the item we wanted so carry on monitoring as before
                    _syncEvent.Set()
                Else
                    ' Only a finished whole-database pass clears both the local and the shared
                    ' flags.
                    doFullSyncDatabase = False
                    doFullSyncFiles = False

                    _doFullSyncDatabase = False
                    _doFullSyncFiles = False
                End If

                _syncType = CurrentSyncTypeEnum.None

                ' The countdown restarts from the end of the pass, not from when it began.
                _nextCheckTime = Now + Me.Settings.CheckInterval
                _checkTimer.Start()
            End While

            If syncCompleted Then
                Me.LastCheckedDateUtc = checkTimeUtc

                If doFullSyncFiles Then
                    Me.LastFullFileSync = checkTimeUtc
                End If

                If doFullSyncDatabase Then
                    Me.LastFullDatabaseSync = checkTimeUtc
                End If

                For Each group As MediaSyncGroupBase In Me.Settings.MediaSyncItems
                    group.LastSyncDateUtc = checkTimeUtc
                    If group.IsInitialised = False Then group.Initialise(Me)
                Next
            End If

            ' Reached when a pass was abandoned or the provider stopped; _doFullSyncDatabase is
            ' cleared here while _doFullSyncFiles is kept, and the timer sets _doFullSyncDatabase
            ' again when the next check falls due.
            Me.CheckingInProgress = False
            _doFullSyncDatabase = False

            _nextCheckTime = Now + Me.Settings.CheckInterval

            ' The timer is only restarted while running, so shutdown leaves it stopped.
            If Me.Status = SyncProviderStatusEnum.Started Then
                _checkTimer.Start()
            End If
        Loop While Me.Status = SyncProviderStatusEnum.Started

        ExitMethod2()
    End Sub

    ''' <summary>
    ''' Mark local media that no longer belongs to any sync group for deletion, and unmark media that is in use again
    ''' </summary>
    ''' <param name="localData">The local sync table</param>
    ''' <param name="adapter">The adapter used to write the table back</param>
    ''' <param name="fullSync">True to compare against all server items, otherwise against the deleted items</param>
    ''' <param name="allServerItems">All media items of the sync groups</param>
    Private Async Function CheckDeletedMediaAsync(localData As DataTable, adapter As SQLite.SQLiteDataAdapter, fullSync As Boolean, allServerItems As List(Of MediaItemModifiedInfo)) As Task
        ' Moves rows through a two-step deletion: a row no longer wanted becomes
        ' MarkedForDeletionInEx, then MarkedForDeletion once KeepDeletionsFor has passed since it
        ' was marked, and any row wanted again returns to Pending; DeleteMediaItems removes the
        ' MarkedForDeletion rows.
        EnterMethod2()

        'Dont bother if files are never deleted
        If Me.Settings.KeepDeletedRemoteItems Then
            ExitMethod2(___BRDebug.DebugMode, "KeepDeletedRemoteItems is set")
            Return
        End If

        Dim itemsProcessed As Integer

        Dim deletedMediaInfo As New MediaSyncDeletedMedia(SyncAppContext.Current.SyncEngine.MyriadDatabase)
        Dim listOfDeletedMedia As New List(Of MediaItemDeletedInfo)
        Try
            ' Asks the server database for its deleted items, passing the current local time less
            ' ten seconds; if this fails the list stays empty and the incremental checks below
            ' treat every marked row as wanted again.
            listOfDeletedMedia = Await deletedMediaInfo.GetDeletedItemsAsync(True, Now - TimeSpan.FromSeconds(10))
        Catch ex As Exception
            AddToLog(String.Format(BackupResources.FailedToCheckForDeletedItemsValueText, ex.Message), True)
        End Try

        ' Ids are reduced to a distinct list once so each row only needs a Contains test.
        Dim allServerMediaIDs As List(Of Integer) = allServerItems.[Select](Function(si) si.MediaId).ToList
        allServerMediaIDs = allServerMediaIDs.Distinct.ToList

        Dim dataRowCount As Integer = localData.Rows.Count
        Dim nowTime As DateTime
        Dim itemIndex As Integer

        ' Set before any Update here because the previous caller may have left a different UPDATE
        ' text on the adapter.
        adapter.UpdateCommand.CommandText = "UPDATE [t_media] SET [Status] = @Status, [LastCheckedUtc] = @LastCheckedUtc WHERE [MediaId] = @MediaId"
        nowTime = DateTime.Now
        For itemIndex = 0 To localData.Rows.Count() - 1
            Dim mediaRow As DataRow = localData.Rows(itemIndex)
            CurrentProgress.CurrentActionCaption = String.Format(SyncResources.SyncingValueEllipsisText, mediaRow.Item("MediaId"))
            ' Computed before the counter is increased, so the first row shows 0%.
            TotalProgress.CurrentActionProgress = itemsProcessed / dataRowCount * 100
            Select Case mediaRow("Status")
                Case ItemSyncStatusEnum.MarkedForDeletion
                    ' In a full pass a row is wanted when its id is in the group items; in an
                    ' incremental pass a row is wanted when its id is absent from the server's
                    ' deleted list.
                    If fullSync Then
                        If allServerMediaIDs.Contains(mediaRow.Item("MediaId")) Then
                            'This file is still being used and we shouldn't be deleting it
                            mediaRow("Status") = ItemSyncStatusEnum.Pending
                            mediaRow("LastCheckedUtc") = DateTime.UtcNow

                            ' Update writes every pending change in the table, not only this row,
                            ' including rows added by the reconciliation loop.
                            adapter.Update(localData)
                        End If
                    Else
                        If listOfDeletedMedia.Where(Function(d As MediaItemDeletedInfo)
                                                        Return d.MediaId = mediaRow.Item("MediaId")
                                                    End Function).FirstOrDefault Is Nothing Then
                            'This file is still being used and we shouldn't be deleting it
                            mediaRow("Status") = ItemSyncStatusEnum.Pending
                            mediaRow("LastCheckedUtc") = DateTime.UtcNow

                            adapter.Update(localData)
                        End If
                    End If

                Case ItemSyncStatusEnum.MarkedForDeletionInEx
                    If fullSync Then
                        If allServerMediaIDs.Contains(mediaRow.Item("MediaId")) Then
                            'This file is still being used and we shouldn't be deleting it
                            mediaRow("Status") = ItemSyncStatusEnum.Pending
                            mediaRow("LastCheckedUtc") = DateTime.UtcNow

                            adapter.Update(localData)
                        Else
                            ' A row with no LastCheckedUtc has no start for its grace period, so
                            ' it goes straight to MarkedForDeletion.
                            If IsDBNull(mediaRow.Item("LastCheckedUtc")) Then    'Should never be null in this case
                                mediaRow("Status") = ItemSyncStatusEnum.MarkedForDeletion
                                mediaRow("LastCheckedUtc") = DateTime.UtcNow

                                adapter.Update(localData)
                            Else
                                Dim lastCheckedUtc As DateTime = CDate(mediaRow.Item("LastCheckedUtc"))

                                DateTime.SpecifyKind(lastCheckedUtc, DateTimeKind.Utc)

                                ' With KeepDeletionsFor of 7 days, a row marked at 10:00 UTC on
                                ' one day becomes MarkedForDeletion on the first pass after 10:00
                                ' UTC seven days later.
                                If lastCheckedUtc + Me.KeepDeletionsFor < DateTime.UtcNow Then
                                    mediaRow("Status") = ItemSyncStatusEnum.MarkedForDeletion
                                    mediaRow("LastCheckedUtc") = DateTime.UtcNow

                                    adapter.Update(localData)
                                End If
                            End If
                        End If
                    Else
                        If listOfDeletedMedia.Where(Function(d As MediaItemDeletedInfo)
                                                        Return d.MediaId = mediaRow.Item("MediaId")
                                                    End Function).FirstOrDefault Is Nothing Then
                            'This file is still being used and we shouldn't be deleting it
                            mediaRow("Status") = ItemSyncStatusEnum.Pending
                            mediaRow("LastCheckedUtc") = DateTime.UtcNow

                            adapter.Update(localData)
                        Else
                            If IsDBNull(mediaRow.Item("LastCheckedUtc")) Then    'Should never be null in this case
                                mediaRow("Status") = ItemSyncStatusEnum.MarkedForDeletion
                                mediaRow("LastCheckedUtc") = DateTime.UtcNow

                                adapter.Update(localData)
                            Else
                                Dim lastCheckedUtc As DateTime = CDate(mediaRow("LastCheckedUtc"))

                                DateTime.SpecifyKind(lastCheckedUtc, DateTimeKind.Utc)

                                If lastCheckedUtc + Me.KeepDeletionsFor < DateTime.UtcNow Then
                                    mediaRow("Status") = ItemSyncStatusEnum.MarkedForDeletion
                                    mediaRow("LastCheckedUtc") = DateTime.UtcNow

                                    adapter.Update(localData)
                                End If
                            End If
                        End If
                    End If
                Case Else
                    ' Rows in any other state are marked for delayed deletion when missing from
                    ' the group items in a full pass, or present in the deleted list in an
                    ' incremental pass; LastCheckedUtc starts the grace period.
                    If fullSync Then
                        If allServerMediaIDs.Contains(mediaRow.Item("MediaId")) = False Then
                            AddToLog(String.Format(SyncResources.MarkedMediaValueForDeletionInValueDaysText, mediaRow.Item("MediaId"), KeepDeletionsFor.Days), True)

                            mediaRow("Status") = ItemSyncStatusEnum.MarkedForDeletionInEx
                            mediaRow("LastCheckedUtc") = DateTime.UtcNow

                            adapter.Update(localData)
                        End If
                    Else
                        If listOfDeletedMedia.Where(Function(d As MediaItemDeletedInfo)
                                                        Return d.MediaId = mediaRow.Item("MediaId")
                                                    End Function).FirstOrDefault IsNot Nothing Then
                            AddToLog(String.Format(SyncResources.MarkedMediaValueForDeletionInValueDaysText, mediaRow.Item("MediaId"), KeepDeletionsFor.Days), True)

                            mediaRow("Status") = ItemSyncStatusEnum.MarkedForDeletionInEx
                            mediaRow("LastCheckedUtc") = DateTime.UtcNow

                            adapter.Update(localData)
                        End If

                    End If
            End Select
            itemsProcessed += 1
            ' Stops between rows when the provider stops; unchecked rows keep their status until
            ' the next pass.
            If Me.Status <> SyncProviderStatusEnum.Started Then Exit For

            UpdateTimeRemaining(nowTime, itemIndex + 1, localData.Rows.Count)
        Next

        ExitMethod2()
    End Function

    ''' <summary>
    ''' Check the files of a media item against the media store and sync them to the local cache
    ''' </summary>
    ''' <param name="mediaRow">Details about the media row we want to sync</param>
    ''' <param name="adapter">The adapter used to write the table back</param>
    ''' <param name="localData">The local sync table</param>
    ''' <param name="ct">Token to interrupt the sync</param>
    ''' <returns>True if all the sync actions of the item succeeded</returns>
    Private Async Function CheckAndSyncMediaIdAsync(mediaRow As DataRow, adapter As SQLite.SQLiteDataAdapter, localData As DataTable, ct As CancellationToken) As Task(Of Boolean)
        ' Returns False on missing inputs; otherwise it reads the item from the server, decides
        ' which files need deleting, renaming or downloading, runs those steps in order and
        ' records the result in the row.
        If mediaRow Is Nothing OrElse adapter Is Nothing OrElse localData Is Nothing Then Return False

        EnterMethod2(, String.Format("ID: {0}", mediaRow("MediaId")))

        Dim bSyncMediaLine As Boolean = True
        Dim filesCollection As New Queue(Of List(Of SyncAction))
        Dim remoteMedia As GaldeLio.MyriadMediaEngineCore6.MediaItem = Nothing

        Dim sourceMediaId As Integer = mediaRow("MediaId")
        ' Shown to observers while this item is processed and reset to 0 in the Finally block.
        Me.SyncingMediaId = sourceMediaId

        Dim getMediaInfoRetries As Integer
        Dim serverUnreachable As Boolean
        Dim totalActionCount As Integer
        Dim actionCounter As Integer

        Try
            'Set the state to syncing in the mediasync database.  This will prevent us from confusing the Cache with a partial file
            Dim remoteFileTitleNoPrefixNoExtension As String = MyriadMedia.GetMediaItemFileTitle(sourceMediaId)

            ' Saving Syncing before touching files means an interrupted run leaves a Syncing row,
            ' which the next pass turns back into Pending.
            If Not mediaRow("Status") = ItemSyncStatusEnum.Syncing Then
                mediaRow("Status") = ItemSyncStatusEnum.Syncing

                adapter.UpdateCommand.CommandText = "UPDATE [t_media] SET [Status] = @Status WHERE [MediaId] = @MediaId"
                adapter.Update(localData)
            End If

            ' Reads the item up to three times: each miss adds one and waits 5 seconds, so three
            ' misses take about 15 seconds, while a successful read ends the loop at once.
            Do
                Dim remoteMediaItems As Common6.ObjectResult(Of MediaItems) = Await SyncEngine.MyriadDatabase.Media.ReadItemsAsync(New List(Of Integer)({sourceMediaId}), 0, True, MediaItemAdditionalInfoEnum.All)

                If remoteMediaItems IsNot Nothing AndAlso remoteMediaItems.Result.Count <> 0 Then
                    remoteMedia = remoteMediaItems.Result.Item(0)
                End If

                If remoteMedia Is Nothing Then
                    'Don't pound the server too hard if there's a problem
                    getMediaInfoRetries += 1
                    Try
                        ' A cancelled delay throws; if the token was cancelled the loop ends and
                        ' the cancellation branch below handles it.
                        Await Task.Delay(5000, ct)
                    Catch ex As Exception
                        If ct.IsCancellationRequested Then Exit Do
                    End Try
                Else
                    If remoteMedia.TotalLength < TimeSpan.Zero Then
                        getMediaInfoRetries = 3
                    Else
                        getMediaInfoRetries = 3
                    End If
                End If
            Loop While getMediaInfoRetries < 3

            ' A cancelled read leaves the row Pending and returns False straight away.
            If ct.IsCancellationRequested Then
                AddToLog(String.Format(SyncResources.SyncForMediaIDValueWasInterruptedText, sourceMediaId), True)
                mediaRow("Status") = ItemSyncStatusEnum.Pending

                adapter.Update(localData)
                Me.SyncingMediaId = 0

                Return False
            End If

            If remoteMedia Is Nothing Then
                'Check DB is still available or abort
                If Await SyncEngine.MyriadDatabase.FileLocations.SqlConnectionSettings.TestServerConnectionAsync(30, True) = False Then
                    serverUnreachable = True
                End If

                AddToLog(String.Format(SyncResources.CouldNotReadMediaItemValueFromMyriadDatabaseText, sourceMediaId) & If(serverUnreachable, SyncResources.ColonServerUnreachableText, ""), True)
                mediaRow("Status") = ItemSyncStatusEnum.Pending
                bSyncMediaLine = False

                adapter.Update(localData)

                ' Exit Try jumps to the Finally block, skipping the file actions and the final row
                ' update; the Pending status was already saved above.
                Exit Try
            End If

            ' A negative TotalLength marks the item for delayed deletion and skips the file work;
            ' bSyncMediaLine is still True, so the method returns True.
            If remoteMedia.TotalLength < TimeSpan.Zero Then
                AddToLog(String.Format(SyncResources.MarkingMediaItemValueAsRequiringDeletionText, sourceMediaId), True)
                mediaRow("Status") = ItemSyncStatusEnum.MarkedForDeletionInEx

                adapter.Update(localData)

                Exit Try
            End If

            'Get all media files (not filtered in any way)
            Dim rawMediaFiles As List(Of String) = SyncEngine.MyriadDatabase.Media.GetMediaItemFilesEx(sourceMediaId, LocationTypeEnum.Local, True)

            ' Refreshes ContentExists, which the next test reads.
            remoteMedia.CheckContentExists()

            If remoteMedia.ContentExists <> ContentExistsEnum.OK OrElse remoteMedia.AudioFormat Is Nothing Then
                'File has been removed from the media store so remove the local copies
                Dim localMatches As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Me.SyncEngine.LocalMyriadDatabase.FileLocations.Media, FileIO.SearchOption.SearchAllSubDirectories, remoteFileTitleNoPrefixNoExtension & "*.*")
                For Each rmf As String In localMatches
                    Try
                        System.IO.File.Delete(rmf)
                    Catch ex As Exception
                        bSyncMediaLine = False
                    End Try
                Next
            Else
                ' Filter out preview files from the list of files
                rawMediaFiles = (From f As String In rawMediaFiles
                                 Where f.IndexOf("\Media\Previews\", StringComparison.InvariantCultureIgnoreCase) < 0).ToList

                ' The main audio file on the server; its write time is compared with an already
                ' downloaded NEW file below.
                Dim remoteFile As String = SyncEngine.MyriadDatabase.Media.GetItemFilename(sourceMediaId, remoteMedia.AudioFormat.FormatType)

                SyncEngine.LocalMyriadDatabase.Media.GetItemFilename(sourceMediaId, remoteMedia.AudioFormat.FormatType)

                Dim allFiles As New List(Of LocalSyncFileToSync)
                Dim remoteMediaLocation As String = Me.Context.SharedSettings.FileLocations.GetMediaItemBaseLocation(sourceMediaId, LocationTypeEnum.Local)

                ' Each server path is mapped to the local cache by replacing the server's base
                ' location with the local media folder, so the folder layout under both is the
                ' same.
                allFiles.AddRange(From remoteFilePath As String In rawMediaFiles
                                  Select New LocalSyncFileToSync(remoteFilePath, remoteFilePath.Replace(remoteMediaLocation, Me.SyncEngine.LocalMyriadDatabase.FileLocations.Media)))

                Dim deleteActions As New List(Of SyncAction)
                Dim renameOLDActions As New List(Of SyncAction)
                Dim downloadActions As New List(Of SyncAction)
                Dim renameNEWActions As New List(Of SyncAction)
                Dim deleteOLDActions As New List(Of SyncAction)

                ' The five lists are queued before being filled, so they run in this order: delete
                ' leftovers, rename live files to OLD, download to NEW, rename NEW to live, delete
                ' OLD and unwanted NEW files.
                filesCollection.Enqueue(deleteActions)
                filesCollection.Enqueue(renameOLDActions)
                filesCollection.Enqueue(downloadActions)
                filesCollection.Enqueue(renameNEWActions)
                filesCollection.Enqueue(deleteOLDActions)

                For Each newFile As LocalSyncFileToSync In allFiles
                    If ct.IsCancellationRequested Then
                        Exit For
                    End If

                    'OLD files shouldn't exist so always delete them
                    If newFile.LocalOLDFile.Exists Then
                        deleteActions.Add(New SyncAction(SyncActionEnum.DeleteFile, newFile.LocalOLDFile.FullName))
                    End If

                    ' An existing NEW file whose write time matches the server's main audio file
                    ' is kept and only renamed into place; any other NEW file is discarded in the
                    ' last list.
                    If newFile.LocalNEWFile.Exists Then   'A NEW file has already been downloaded
                        If newFile.LocalNEWFile.LastWriteTimeUtc = New FileInfo(remoteFile).LastWriteTimeUtc Then
                            If newFile.LocalFile.Exists Then
                                renameOLDActions.Add(New SyncAction(SyncActionEnum.RenameFile, newFile.LocalFile.FullName, newFile.LocalOLDFile.FullName))
                            End If

                            'So all that is remaining to do is to rename the media
                            renameNEWActions.Add(New SyncAction(SyncActionEnum.RenameFile, newFile.LocalNEWFile.FullName, newFile.LocalFile.FullName))
                            ' Queued in the first list, so it runs before the renames that follow.
                            deleteActions.Add(New SyncAction(SyncActionEnum.DeleteFile, newFile.LocalOLDFile.FullName))
                        Else
                            deleteOLDActions.Add(New SyncAction(SyncActionEnum.DeleteFile, newFile.LocalNEWFile.FullName))
                        End If

                    Else  'A NEW file may be required
                        ' A copy is needed when the local file is missing or IsDateNear with a
                        ' tolerance of 2.0 reports its write time as not near the server file's.
                        If (newFile.LocalFile.Exists = False OrElse IsDateNear(newFile.LocalFile.LastWriteTimeUtc, New FileInfo(newFile.RemoteFile.FullName).LastWriteTimeUtc, 2.0) = False) Then
                            'The remote file is newer so rename the local file to '.OLD' before downloading
                            If newFile.LocalFile.Exists Then
                                ' The live file is kept as OLD until the new copy is complete, and
                                ' removed in the last list.
                                renameOLDActions.Add(New SyncAction(SyncActionEnum.RenameFile, newFile.LocalFile.FullName, newFile.LocalOLDFile.FullName))
                            End If

                            ' Downloading to the NEW name means a partial copy never replaces the
                            ' live file; DownloadFileAsync deletes the NEW file when the copy
                            ' fails.
                            downloadActions.Add(New SyncAction(SyncActionEnum.DownloadFile, newFile.RemoteFile.FullName, newFile.LocalNEWFile.FullName))
                            renameNEWActions.Add(New SyncAction(SyncActionEnum.RenameFile, newFile.LocalNEWFile.FullName, newFile.LocalFile.FullName))
                            deleteOLDActions.Add(New SyncAction(SyncActionEnum.DeleteFile, newFile.LocalOLDFile.FullName))
                        End If
                    End If
                Next

                For Each action As SyncAction In deleteActions
                    Append2(, String.Format("Deleting {0}", action.Source))
                Next

                For Each action As SyncAction In renameOLDActions
                    Append2(, String.Format("Renaming {0} to {1}", action.Source, action.Destination))
                Next

                For Each action As SyncAction In deleteOLDActions
                    Append2(, String.Format("Deleting {0}", action.Source))
                Next

                For Each action As SyncAction In renameNEWActions
                    Append2(, String.Format("Renaming {0} to {1}", action.Source, action.Destination))
                Next
            End If

            'Finish both loops if we are interrupted
            If ct.IsCancellationRequested Then
                ' Clearing the queue skips all file work, and the cancellation test below then
                ' keeps the row out of InSync.
                filesCollection.Clear()
            End If

            'Process the queued lists of actions in order
            While filesCollection.Count <> 0
                ' Any Exit While below skips every remaining list, so later steps never run after
                ' an earlier one failed.
                If ct.IsCancellationRequested OrElse Me.Status <> SyncProviderStatusEnum.Started Then
                    Exit While
                End If

                Dim actions As List(Of SyncAction) = filesCollection.Dequeue

                ' Only actions of lists actually taken from the queue are counted, so stopping
                ' early leaves actionCounter short of totalActionCount or the queue non-empty.
                totalActionCount += actions.Count

                For Each action As SyncAction In actions
                    ' Each action is tried up to three times; a success leaves with Exit For
                    ' before the one-second delay, so only failed attempts wait.
                    For retryCount As Integer = 1 To 3
                        Dim message As String
                        Dim fname As String

                        Select Case action.Action
                            Case SyncActionEnum.DeleteFile
                                message = String.Format("ACTION (Pass {0}) : Delete file {1} : ", retryCount, action.Source)
                                Try
                                    ' A file that is already gone counts as deleted.
                                    If action.Source.CheckFileExists Then
                                        action.Source.DFSDelete()
                                    End If
                                    actionCounter += 1
                                    message &= " OK"

                                    ' Removal of OLD files is not written to the user log.
                                    If action.Source.ToLower.EndsWith(".old") = False Then
                                        AddToLog(String.Format(SyncResources.DeletedValueText, Path.GetFileName(action.Source)), True)
                                    End If
                                    Exit For
                                Catch ex As Exception
                                    message &= String.Format(" FAIL ({0})", ex.Message)
                                    Append2(___BRDebug.DebugMode, message)
                                    If retryCount = 3 Then Exit While
                                End Try

                            Case SyncActionEnum.DownloadFile
                                ' This first Select only sets the caption and message for
                                ' downloads; the copy itself runs in the second Select.
                                fname = Path.GetFileName(action.Source)
                                Me.CurrentProgress.CurrentActionCaption = String.Format(SyncResources.SyncingValueEllipsisText, fname)

                                message = String.Format("ACTION (Pass {0}): Download file {1} to {2} : ", retryCount, action.Source, action.Destination)

                            Case SyncActionEnum.RenameFile
                                message = String.Format("ACTION (Pass {0}): Rename {1} to {2} : ", retryCount, action.Source, action.Destination)
                                Try
                                    ' RenameFile takes only a new file name, so the file stays in
                                    ' its folder; it throws if the target exists, which is why the
                                    ' queue order clears names first.
                                    My.Computer.FileSystem.RenameFile(action.Source, Path.GetFileName(action.Destination))
                                    actionCounter += 1
                                    message &= " OK"
                                    Exit For
                                Catch ex As Exception
                                    message &= String.Format(" FAIL ({0})", ex.Message)
                                    Append2(___BRDebug.DebugMode, message)
                                    If retryCount = 3 Then Exit While
                                End Try

                        End Select

                        Select Case action.Action
                            Case SyncActionEnum.DownloadFile
                                Try
                                    ' A False result, from a stop, a cancel or a byte count
                                    ' mismatch, ends all processing without further attempts.
                                    If Await DownloadFileAsync(sourceMediaId, action.Source, action.Destination, ct) Then
                                        actionCounter += 1
                                        message &= " OK"
                                        AddToLog(String.Format(SyncResources.SyncedMediaItemValueFileValueText, sourceMediaId.ToInvariantString, fname), True)
                                        Exit For
                                    Else
                                        Exit While
                                    End If
                                Catch ex As Win32Exception When ex.NativeErrorCode = ERROR_DISK_FULL
                                    'The sync drive does not have enough free space to continue
                                    Exit While

                                Catch ex As Exception
                                    ' Line breaks in the message are flattened so the log entry
                                    ' stays on one line.
                                    AddToLog(String.Format(DatabaseResources.FailedToDownloadValueErrorText, Path.GetFileName(action.Source), ex.Message.Replace(vbCrLf, vbLf).Replace(vbLf, " ")), True)

                                    message &= String.Format(" FAIL ({0})", ex.Message)
                                    Append2(___BRDebug.DebugMode, message)

                                    If retryCount = 3 Then Exit While
                                End Try
                        End Select

                        If Me.Status <> SyncProviderStatusEnum.Started Then
                            Exit While
                        End If

                        Await Task.Delay(1000)
                    Next
                Next
            End While

            Dim nowTime As Date = Date.UtcNow

            ' The item is InSync only if nothing failed earlier, every counted action succeeded,
            ' the queue is empty and the sync was not cancelled; for example, 5 queued actions
            ' with 4 done leave it Pending.
            bSyncMediaLine = bSyncMediaLine AndAlso actionCounter = totalActionCount AndAlso filesCollection.Count = 0 AndAlso Not ct.IsCancellationRequested

            If bSyncMediaLine Then
                mediaRow("LastSyncedUtc") = nowTime
                mediaRow("Status") = ItemSyncStatusEnum.InSync

                adapter.UpdateCommand.CommandText = "UPDATE [t_media] SET [Status] = @Status,[LastSyncedUtc] = @LastSyncedUtc,[LastCheckedUtc] = @LastCheckedUtc,[Filename] = @Filename WHERE [MediaId] = @MediaId"

                ' Only items that needed file work update the last-synced id and time.
                If totalActionCount > 0 Then
                    Me.LastSyncedMediaId = sourceMediaId
                    Me.LastSyncedItemDateUtc = nowTime
                End If
            Else
                mediaRow("Status") = ItemSyncStatusEnum.Pending

                adapter.UpdateCommand.CommandText = "UPDATE [t_media] SET [Status] = @Status,[LastCheckedUtc] = @LastCheckedUtc,[Filename] = @Filename WHERE [MediaId] = @MediaId"
            End If

            ' LastCheckedUtc is updated in both cases, and the file name comes from the local
            ' database for the server item's audio format.
            mediaRow("LastCheckedUtc") = nowTime
            If remoteMedia.AudioFormat IsNot Nothing Then
                mediaRow("Filename") = Path.GetFileName(SyncEngine.LocalMyriadDatabase.Media.GetItemFilename(sourceMediaId, remoteMedia.AudioFormat.FormatType))
            End If
            ' One Update writes the row using whichever UPDATE text was chosen above.
            adapter.Update(localData)
        Catch ex As Exception
            ' After an exception the Syncing status saved earlier stays in the table, and the next
            ' pass turns it back into Pending.
            AddToLog(String.Format(SyncResources.FailedToSyncMediaItemValueDescText, sourceMediaId, ex.Message.Replace(vbCrLf, vbLf).Replace(vbLf, " ")), True)
            AppendException2(ex)
        Finally
            CurrentProgress.CurrentActionCaption = SyncResources.SyncingText
            CurrentProgress.CurrentActionProgress = 0

            Me.SyncingMediaId = 0

            ExitMethod2()
        End Try

        ' Thrown after the Finally block so the progress display and SyncingMediaId are reset
        ' first.
        If serverUnreachable Then
            Throw New IO.IOException(GeneralResources.TheServerIsUnreachableText)
        End If

        Return bSyncMediaLine
    End Function

    ''' <summary>
    ''' Copies one file in 1 MiB chunks and returns True only when the byte count matches the
    ''' source; a false result or an exception always leaves no destination file behind.
    ''' </summary>
    Public Async Function DownloadFileAsync(mediaId As Integer, sourceFile As String, destFile As String, ct As CancellationToken) As Task(Of Boolean)
        EnterMethod2()

        Me.CurrentProgress.CurrentActionProgress = 0

        Dim buffer As Byte()
        Dim totalBytesRead As Int64
        Dim totalSize As Int64
        Dim numBytesRead As Int64
        Dim remoteFile As FileInfo
        Dim localFile As FileInfo
        Dim downloadOk As Boolean

        Try
            buffer = New Byte(DOWNLOAD_CHUNK_SIZE - 1) {}
            remoteFile = New FileInfo(sourceFile)
            localFile = New FileInfo(destFile)

            ' Only the first character of the destination is used as the drive; a 300 MB file with
            ' 200 MB free throws the disk-full error before anything is written.
            Dim drive As New DriveInfo(destFile.Substring(0, 1))
            If drive.TotalFreeSpace <= remoteFile.Length Then Throw New Win32Exception(ERROR_DISK_FULL, String.Format(SyncResources.LocalSyncDriveValueNotEnoughFreeSpaceToSyncFileText, destFile.Substring(0, 1).ToUpper))

            ' FileShare.Read lets other readers keep the source file open during the copy.
            Using fsThief As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                totalSize = fsThief.Length

                Using fs As FileStream = localFile.OpenWrite
                    ' The file carries the Temporary attribute while being written; it is cleared
                    ' again only after a complete copy.
                    localFile.Attributes += FileAttributes.Temporary

                    'Copy the file a chunk at a time
                    numBytesRead = Await fsThief.ReadAsync(buffer, 0, DOWNLOAD_CHUNK_SIZE)
                    Do While numBytesRead > 0
                        Await fs.WriteAsync(buffer, 0, CInt(numBytesRead))
                        totalBytesRead += numBytesRead

                        Me.CurrentProgress.CurrentActionCaption = String.Format(SyncResources.SyncingValue1OfValueEllipsisText, Path.GetFileName(sourceFile), ByteFormatter.FormatBytes(totalBytesRead), ByteFormatter.FormatBytes(totalSize))

                        ' For example, 3 MiB of a 12 MiB file shows 25%; an empty source never
                        ' enters the loop, so nothing divides by zero.
                        Me.CurrentProgress.CurrentActionProgress = ToRange(totalBytesRead / totalSize * 100, 0, 100)

                        ' Stopping or cancellation ends the copy early, which leaves the byte
                        ' counts unequal and the partial file to be deleted.
                        If Me.Status <> SyncProviderStatusEnum.Started OrElse ct.IsCancellationRequested Then
                            Exit Do
                        End If

                        numBytesRead = Await fsThief.ReadAsync(buffer, 0, DOWNLOAD_CHUNK_SIZE)
                    Loop
                End Using
            End Using

            downloadOk = (totalBytesRead = totalSize)

            If downloadOk Then
                ' Copying the server's write time lets the later date comparisons see the local
                ' copy as current.
                localFile.LastWriteTimeUtc = remoteFile.LastWriteTimeUtc
                localFile.Attributes -= FileAttributes.Temporary
                Me.DownloadCount += 1
            End If
        Catch ex As Exception
            Append(String.Format("Error downloading file from {0} to {1} : {2}", sourceFile, destFile, ex.Message))
            ' Logged and rethrown so CheckAndSyncMediaIdAsync can retry or stop; the Finally block
            ' still removes the partial file.
            Throw
        Finally
            If Not downloadOk Then
                Try
                    destFile.DFSDelete()
                Catch ex2 As Exception
                    AppendException2(ex2)
                End Try

                ' The progress bar is set to 100 after a failed copy.
                Me.CurrentProgress.CurrentActionProgress = 100
            End If

            ExitMethod2()
        End Try

        Return downloadOk
    End Function

    ''' <summary>
    ''' Copies SQL database backups into the data directory as SQLBackups if new/updated
    ''' </summary>
    Protected Overrides Async Function SyncDatabaseBackupsAsync() As Task
        ' Runs synchronously since nothing in it is awaited; it copies top-level .bak files from
        ' the configured source into a SqlBackups folder under the local data folder.
        Await Task.CompletedTask
        EnterMethod2()

        Dim files As ReadOnlyCollection(Of String) = Nothing
        Dim localBackupPath As String

        Try
            localBackupPath = Path.Combine(SyncAppContext.Current.SyncEngine.LocalMyriadDatabase.FileLocations.Data, "SqlBackups")
            If Not Directory.Exists(localBackupPath) Then Directory.CreateDirectory(localBackupPath)

            ' A failure to create the folder or list the source ends the method, while failures on
            ' single files below are logged and the rest are still copied.
            files = My.Computer.FileSystem.GetFiles(Me.Settings.TransferDBBackupsSourcePath, FileIO.SearchOption.SearchTopLevelOnly, "*.bak")
        Catch ex As Exception
            AddToLog(String.Format(SyncResources.ErorSyncingDatabaseBackupsValueText, ex.Message), True)
            AppendException2(ex)
            ExitMethod2()
            Return
        End Try

        For Each fi As String In files
            Try
                Dim dest As String = Path.Combine(localBackupPath, Path.GetFileName(fi))
                Dim descFile As New FileInfo(dest)
                Dim srcFile As New FileInfo(fi)

                ' A backup is copied when it is missing locally or the source has a newer write
                ' time, overwriting the older copy.
                If (descFile.Exists = False) OrElse (descFile.LastWriteTimeUtc < srcFile.LastWriteTimeUtc) Then
                    File.Copy(fi, dest, True)
                    AddToLog(String.Format(SyncResources.ValueCopiedLocallyText, Path.GetFileName(fi)), True)
                End If
            Catch ex As Exception
                AddToLog(String.Format(SyncResources.FailedToCopyValueLocallyText, Path.GetFileName(fi), ex.Message), True)
                AppendException2(ex)
            End Try
        Next

        ExitMethod2()
    End Function

    Public Overrides Async Function GetSyncItemCountAsync() As Task(Of Integer)
        Try
            'Open the Sync Database so we can access the mediasync table
            Using sqlConn As SQLite.SQLiteConnection = Await SyncAppContext.Current.SyncEngine.SyncDatabase.OpenConnectionAsync
                ' Counts InSync rows across the whole t_media table without the file-type filter
                ' used by the loop; the status enum is appended to the SQL as its number.
                Using sqlCmd As New SQLite.SQLiteCommand("SELECT COUNT(id) FROM [t_media] WHERE [Status] = " & ItemSyncStatusEnum.InSync, sqlConn)
                    Return CInt(Await sqlCmd.ExecuteScalarAsync())
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, such as the sync database not opening, is reported as 0.
            Return 0
        End Try
    End Function
#End Region

End Class

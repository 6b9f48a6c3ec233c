Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.ConvertData
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SharedSettings
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadSyncCore6
Imports Prism.Commands

Partial Public MustInherit Class SyncProviderBase
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        ' propName must match the property name exactly, or bindings miss the change. The event is
        ' raised on whichever thread sets the property.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event LogText As LogTextEventHandler

    Public Event ItemSynced As ItemSyncedEventHandler
    Public Event ItemDeleted As ItemDeletedEventHandler
    Public Event Started As StartedEventHandler
    Public Event Stopped As StoppedEventHandler

#End Region

    Public Property Context As SyncAppContext
    ''' <summary>Gets or sets maximum time span to keep database info about synced objects which may be deleted - solves the problem of syncing only a sub set of files and then another device deleting one or more, we stop resyncing them - default 4 days</summary>
    Public Property KeepDeletionsFor As TimeSpan = TimeSpan.FromDays(4)

    Public Property CurrentProgress As ProgressClass = New ProgressClass()

    Public Property TotalProgress As ProgressClass = New ProgressClass()


    Private _CheckNowCommand As DelegateCommand = New DelegateCommand(AddressOf ExecuteCheckNow, AddressOf CanExecuteCheckNow)
    Public ReadOnly Property CheckNowCommand As DelegateCommand
        Get
            Return _CheckNowCommand
        End Get
    End Property

    Public Property SyncEngine As SyncEngine

    Protected _changeFlag As Integer
    ''' <summary>To allow a worker thread to sleep (with TimeSpan support which an infinite Sleep() doesn't have!) and be woken (immediately), a CancellationTokenSource.Cancel (with CancellationToken in the Sleep) is used.</summary>
    Protected _cts As CancellationTokenSource
    Protected _syncEvent As ManualResetEventSlim
    ''' <summary>Objects which are synced are tracked so they can be deleted later if necessary. This should be persistent over shutdowns etc</summary>
    Protected _deletedMedia As MediaSyncDeletedMedia ' middle thing

    Protected _backOffUntil As Date  'When a provider is backing off in cloud storage maximumSyncInterval, we record how long the maximum backoff time is

    Protected _lastTokenCheckUtc As Date

    ''' <summary>Last time the Cloud Storage receive </summary>
    Protected _lastCloudStorageCheckUtc As Date

    Protected _lastTransferDBBackupsUtc As Date

    Protected _syncTask As Tasks.Task
    Protected _isRunning As Boolean

    ''' <summary>As we are transferring multiple files concurrently we look after a more equal interleaving of files across the group of transfers.</summary>
    Protected _fileThrottle As TimeSpan


    Protected _StoppedEvent As ManualResetEventSlim

    Protected ReadOnly _lock As Object = New Object

    ''' <summary>keep a list of all items in cloud to see if they need fixing</summary>
    Protected _cloudDbRows As ConcurrentDictionary(Of Integer, MediaTransportFile)

    Protected _isUploadingSqlBackups As Boolean

    ''' <summary>check time try      2 times a day as pause variable</summary>
    Protected _localDeletionPollInterval As Integer

    Protected _failedToAccessEitherEnd As Boolean


    Protected _lastSyncDateUtc As Date?

    Protected disposedValue As Boolean


#Region "Public Properties"
    ''' <summary>
    ''' Unique Code identifying the Sync Provider
    ''' </summary>
    Public MustOverride ReadOnly Property ProviderType As SyncProvidersEnum

    ''' <summary>
    ''' Handle a Sync Group which has been queued for modification
    ''' </summary>
    Public MustOverride Sub RemoveModifiedGroup(ByVal group As MediaSyncGroupBase)

    ''' <summary>
    ''' Return the number of items to be synced
    ''' </summary>
    Public MustOverride Function GetSyncItemCountAsync() As Task(Of Integer)

    ''' <summary>
    ''' Increments every 1 time a Sync is downloaded
    ''' </summary>
    Public Property DownloadCount As UInteger

    ''' <summary>
    ''' Increments everytime a local deletion is detected
    ''' </summary>
    Public Property LocalDeletionCount As UInteger

#End Region

    ''' <summary>
    ''' Only Logging and _syncEvent are created here. _cts, _StoppedEvent and the other
    ''' synchronisation fields stay Nothing until a derived provider sets them.
    ''' </summary>
    Public Sub New()
        Logging = New AppLog()
        _syncEvent = New ManualResetEventSlim()
    End Sub

    Private _syncDBTableName As String
    Public Property SyncDBTableName As String
        Get
            Return _syncDBTableName
        End Get
        Protected Set(value As String)
            _syncDBTableName = value
        End Set
    End Property

    ''' <summary>
    ''' May return Nothing before the provider has created its token source.
    ''' </summary>
    Public ReadOnly Property CancellationTokenSource As CancellationTokenSource
        Get
            Return _cts
        End Get
    End Property

#Region "base functions for all sync providers to run in their own task, be it uploading or downloading"

    ''' <summary>
    ''' Raises the event to tell all the workers to start
    ''' </summary>
    Protected Sub RaiseStarted()
        ' Handlers run synchronously on the caller's thread before this returns.
        RaiseEvent Started(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Raises the event to tell all the workers to stop
    ''' </summary>
    Protected Sub RaiseStopped()
        RaiseEvent Stopped(Me, EventArgs.Empty)
    End Sub

    Private _isFullSync As Boolean
    ''' <summary>
    ''' true if we've synced before and then last synced ID to compare with
    ''' </summary>
    Public Property IsFullSync As Boolean
        Get
            Return _isFullSync
        End Get
        Protected Set(value As Boolean)
            _isFullSync = value
        End Set
    End Property

#End Region


    ''' <summary>If the Cloud Storage is backing off then this is the maximum time to backoff for</summary>
    Public Overridable Property BackOffUntil As Date  'When a provider is backing off in cloud storage maximumSyncInterval, we record how long the maximum backoff time is
        Set(value As Date)
            _backOffUntil = value
        End Set
        Get
            Return _backOffUntil
        End Get
    End Property

#Region "Public properties"

    Private _HasPeriodicSync As Boolean
    ''' <summary>When set Synchronise() is called every SyncInterval, MUST BE SET</summary>
    Public Property HasPeriodicSync As Boolean
        Get
            Return _HasPeriodicSync
        End Get
        Protected Set(value As Boolean)
            ' Notify only on a real change, so bindings are not refreshed needlessly.
            If _HasPeriodicSync.Equals(value) = False Then
                _HasPeriodicSync = value
                NotifyPropertyChanged("HasPeriodicSync")
            End If
        End Set
    End Property

    Private _CanUserSync As Boolean
    ''' <summary>When set Synchronise() can be called by the user.</summary>
    Public Property CanUserSync As Boolean
        Get
            Return _CanUserSync
        End Get
        Protected Set(value As Boolean)
            If _CanUserSync.Equals(value) = False Then
                _CanUserSync = value
                NotifyPropertyChanged("CanUserSync")
            End If
        End Set
    End Property

    Private _CachePath As String
    ''' <summary>
    ''' Set if we create a temporary cache if required
    ''' </summary>
    Public Overridable Property CachePath As String
        Get
            Return _CachePath
        End Get
        Protected Set(value As String)
            ' The Nothing test comes first because calling Equals on Nothing would throw. Setting
            ' Nothing over Nothing still raises the notification.
            If _CachePath Is Nothing OrElse _CachePath.Equals(value) = False Then
                _CachePath = value
                NotifyPropertyChanged("CachePath")
            End If
        End Set
    End Property

    Private _TimeRemaining As String
    ''' <summary>
    ''' Time remaining or description
    ''' </summary>
    Public Property TimeRemaining As String
        Get
            Return _TimeRemaining
        End Get
        Protected Set(value As String)
            ' Same pattern as CachePath. A Nothing field always notifies, even when the new value
            ' is also Nothing.
            If _TimeRemaining Is Nothing OrElse _TimeRemaining.Equals(value) = False Then
                _TimeRemaining = value
                NotifyPropertyChanged("TimeRemaining")
            End If
        End Set
    End Property

    Private _HasTimeRemaining As Boolean
    ''' <summary>
    ''' When set the time remaining property is displayed to the user
    ''' </summary>
    Public Property HasTimeRemaining As Boolean
        Get
            Return _HasTimeRemaining
        End Get
        Set(value As Boolean)
            If _HasTimeRemaining.Equals(value) = False Then
                _HasTimeRemaining = value
                NotifyPropertyChanged("HasTimeRemaining")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The status starts as Stopped, so the first enable from IsEnabled triggers StartupAsync.
    ''' </summary>
    Private _Status As SyncProviderStatusEnum = SyncProviderStatusEnum.Stopped
    ''' <summary>
    ''' Current running status of the sync provider
    ''' </summary>
    Public Property Status As SyncProviderStatusEnum
        Get
            Return _Status
        End Get
        Protected Set(value As SyncProviderStatusEnum)
            If _Status.Equals(value) = False Then
                _Status = value

                NotifyPropertyChanged("Status")

                ' CanExecuteCheckNow reads Status, so every status change must re-query the
                ' command. Without this the button would keep a stale enabled state.
                CheckNowCommand.RaiseCanExecuteChanged()

                Select Case _Status
                    Case SyncProviderStatusEnum.Starting
                        AddToLog(My.Resources.SyncResources.MediaSyncStartedText)

                    Case SyncProviderStatusEnum.Stopping
                        AddToLog(My.Resources.SyncResources.MediaSyncStoppingEllipsisText)

                    Case SyncProviderStatusEnum.Stopped
                        AddToLog(My.Resources.SyncResources.MediaSyncStoppedEllipsisText)

                    Case SyncProviderStatusEnum.Running
                        AddToLog(My.Resources.SyncResources.MediaSyncStartedText)


                End Select
            End If
        End Set
    End Property

    ''' <summary>
    ''' Flag set on successful connection to service
    ''' </summary>
    Protected _IsAuthenticated As Boolean
    Public Property IsAuthenticated As Boolean
        Get
            Return _IsAuthenticated
        End Get
        Protected Set(value As Boolean)
            If _IsAuthenticated.Equals(value) = False Then
                _IsAuthenticated = value
                NotifyPropertyChanged("IsAuthenticated")
            End If
        End Set
    End Property

    Private _SyncingMediaId As Integer
    ''' <summary>
    ''' Holds MediaID of item being synced
    ''' </summary>
    Public Property SyncingMediaId As Integer
        Get
            Return _SyncingMediaId
        End Get
        Protected Set(value As Integer)
            If _SyncingMediaId.Equals(value) = False Then
                _SyncingMediaId = value
                NotifyPropertyChanged("SyncingMediaId")
            End If
        End Set
    End Property

    Private _FileTransferIsActive As Boolean
    ''' <summary>
    ''' Gets or sets the flag which signifies {Syncing media|syncing db}
    ''' </summary>
    Public Property FileTransferIsActive As Boolean
        Get
            Return _FileTransferIsActive
        End Get
        Set(value As Boolean)
            If _FileTransferIsActive.Equals(value) = False Then
                _FileTransferIsActive = value
                NotifyPropertyChanged("FileTransferIsActive")
            End If
        End Set
    End Property

    Protected _CheckingInProgress As Boolean
    ''' <summary>Whenever a check is initiated by the user or at a periodic interval this flag is set. Shouldn't be reset until the Sync checking and any files/images/etc. are uploaded accordingly</summary>
    Public Property CheckingInProgress As Boolean
        Get
            Return _CheckingInProgress
        End Get
        Protected Set(value As Boolean)
            If _CheckingInProgress.Equals(value) = False Then
                _CheckingInProgress = value
                NotifyPropertyChanged("CheckingInProgress")
                ' CanExecuteCheckNow also reads this flag. Every DelegateCommand on this object is
                ' refreshed, not only CheckNowCommand.
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property


    Protected _isEnabled As Boolean

    ''' <summary>
    ''' Provider will only run if ENABLED - if disabled then no work is done regardless of any other flags
    ''' </summary>
    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(value As Boolean)
            If _isEnabled.Equals(value) = False Then
                _isEnabled = value
                ' Settings must be set before IsEnabled changes, or this line throws
                ' NullReferenceException. The value is stored before anyone is notified, so
                ' handlers already see the persisted setting.
                Settings.IsEnabled = _isEnabled
                NotifyPropertyChanged("IsEnabled")

                ' Turning on from Stopped starts the provider. Any other change made while
                ' Starting or Running cancels and then shuts down, in that order. A change made
                ' while Stopping is ignored. The calls are not awaited, so the setter returns
                ' before start-up or shut-down completes.
                If _isEnabled = True AndAlso Status = SyncProviderStatusEnum.Stopped Then
                    StartupAsync()
                ElseIf Status = SyncProviderStatusEnum.Starting OrElse Status = SyncProviderStatusEnum.Running Then
                    Cancel()
                    ShutdownAsync()
                End If
            End If
        End Set
    End Property


    Private _LastCheckedDateUtc As Date
    Public Overridable Property LastCheckedDateUtc As Date
        Get
            Return _LastCheckedDateUtc
        End Get
        Protected Set(value As Date)
            If _LastCheckedDateUtc.Equals(value) = False Then
                _LastCheckedDateUtc = value
                NotifyPropertyChanged("LastCheckedDateUtc")
            End If
        End Set
    End Property

#Region "Last Item Synced"

    Private _LastSyncedItemDateUtc As Date?
    ''' <summary>
    ''' LastModifed date of last item processed
    ''' </summary>
    Public Property LastSyncedItemDateUtc As Date?
        Get
            Return _LastSyncedItemDateUtc
        End Get
        Protected Set(value As Date?)
            ' Nullable Equals treats two Nothing values as equal, so clearing an already empty
            ' date raises nothing.
            If _LastSyncedItemDateUtc.Equals(value) = False Then
                _LastSyncedItemDateUtc = value
                NotifyPropertyChanged("LastSyncedItemDateUtc")
                ' Both LastSyncedItemDateLocal and HasLastSyncedDate are computed from this field,
                ' so their bindings must be told as well.
                NotifyPropertyChanged("LastSyncedItemDateLocal")
                NotifyPropertyChanged("HasLastSyncedDate")
            End If
        End Set
    End Property
    Public Property LastSyncDateUtc As Date?
        Get
            Return _lastSyncDateUtc
        End Get
        Set(value As Date?)
            ' Unlike the other setters, this raises no PropertyChanged, so bound views do not
            ' refresh when it changes.
            _lastSyncDateUtc = value
        End Set
    End Property

    Public ReadOnly Property HasLastSyncedDate As Boolean
        Get
            Return _LastSyncedItemDateUtc.HasValue
        End Get
    End Property


    Public ReadOnly Property LastSyncedItemDateLocal As String
        Get
            ' With no date, the result is an empty string rather than an exception.
            If LastSyncedItemDateUtc.HasValue = False Then Return ""
            ' The local time is formatted with the current culture, so the text differs between
            ' machines.
            Return LastSyncedItemDateUtc.Value.ToLocalTime.ToString
        End Get
    End Property

    Private _LastSyncedMediaId As Integer?
    Public Overridable Property LastSyncedMediaId As Integer?
        Get
            Return _LastSyncedMediaId
        End Get
        Protected Set(value As Integer?)
            If _LastSyncedMediaId.Equals(value) = False Then
                _LastSyncedMediaId = value
                NotifyPropertyChanged("LastSyncedMediaId")
            End If
        End Set
    End Property

#End Region


    Private _TimeToNextCheck As String = ""
    ''' <summary>
    ''' Holds Date/Time when next check will occur
    ''' </summary>
    Public Property TimeToNextCheck As String
        Get
            Return _TimeToNextCheck
        End Get
        Protected Set(value As String)
            ' The field starts as an empty string, so the Nothing test matters only after Nothing
            ' has been assigned.
            If _TimeToNextCheck Is Nothing OrElse _TimeToNextCheck.Equals(value) = False Then
                _TimeToNextCheck = value
                NotifyPropertyChanged("TimeToNextCheck")
            End If
        End Set
    End Property

    Private ReadOnly _importTransportFileParams As New MyriadMedia.ImportTransportFileParams(CType(66, MyriadMedia.ImportTransportFileParams.ImportFlags)) With {.PreserveLastModifiedDate = True}

    Protected _Logging As AppLog
    ''' <summary>
    ''' Holds a log of all activity recorded for this sync event
    ''' </summary>
    Public Property Logging As AppLog
        Get
            Return _Logging
        End Get
        Set(value As AppLog)
            ' Equals on AppLog decides whether anything changes. The first assignment always
            ' notifies.
            If _Logging Is Nothing OrElse _Logging.Equals(value) = False Then
                _Logging = value
                NotifyPropertyChanged("Logging")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Adds an entry to the log and optionally raises it to the UI
    ''' </summary>
    Public Sub AddToLog(ByVal message As String, Optional addToUi As Boolean = True)
        ___BRDebug.Append(String.Format("{0}.AddToLog '{1}'", ProviderType, message), CType(5, DebugMode), CType(0, DebugIndent))

        Dim logEntry As New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.MediaSync, "MediaSync", message)

        ' Every entry goes into Logging. Only the UI path also raises LogText.
        If addToUi = True Then
            Logging.Add(logEntry)

            RaiseEvent LogText(Me, logEntry)
        Else
            Logging.Add(logEntry)
        End If
    End Sub


    Public Overridable Sub Cancel()
        Try
            ' _cts is Nothing until a provider creates it, hence the null-conditional. Any
            ' exception from Cancel is discarded.
            _cts?.Cancel()
        Catch ex As Exception
        End Try

        ' The stop event is set even if cancelling threw, so a thread waiting on it is still
        ' released. Nothing happens if the event has not been created.
        _StoppedEvent?.Set()

    End Sub


    ''' <summary>
    ''' The base class does nothing. Providers that keep dates override this method and WriteDates.
    ''' </summary>
    Protected Overridable Sub ReadDates()

    End Sub

    Protected Overridable Sub WriteDates()

    End Sub

    ''' <summary>
    ''' The base ignores invalidated items. A provider overrides this, together with
    ''' RemoveInvalidatedItem, to track them.
    ''' </summary>
    Public Overridable Sub AddInvalidatedItem(mediaId As Integer)

    End Sub

    Public Overridable Sub RemoveInvalidatedItem(mediaId As Integer)

    End Sub

    ''' <summary>
    ''' The base returns False. A provider that does not override this never syncs a single item on
    ''' demand.
    ''' </summary>
    Public Overridable Function SyncItemNow(mediaId As Integer) As Boolean
        Return False
    End Function

    Public Property Settings As SyncProviderSettingsBase

    Public Overridable Property GlobalCloudSyncState As ConcurrentDictionary(Of Integer, MediaTransportFile)

    ''' <summary>Checks that a network connection is available</summary>
    Private Sub CheckNetworkIsAvailable()
        ' This throws instead of returning a flag, so callers must catch CloudStateException to
        ' learn that the network is down.
        If My.Computer.Network.IsAvailable = False Then
            Throw New CloudStateException(My.Resources.SyncResources.ThereIsNoNetworkConnectionText)
        End If
    End Sub

    ''' <summary>Checks that we actually have LocalStorage configured for the Media Locations</summary>
    Private Sub CheckHasRequiredLocalStorage()

        ' Reads the groups of the engine's current provider through SyncAppContext.Current, not
        ' this instance's Settings. The cast assumes every ByMediaID item is a
        ' MediaSyncGroupMediaRange. The query is lazy, so it is re-run for each additional
        ' location.
        Dim myActiveGroups = SyncAppContext.Current.SyncEngine.SyncProvider.Settings.MediaSyncItems _
                        .Where(Function(g) g.SyncItemType = SyncItemTypesEnum.ByMediaID) _
                        .Select(Function(g) CType(g, MediaSyncGroupMediaRange))

        Dim mediaStorageLocations As New List(Of String)
        ' The main media folder is always checked, whatever groups exist.
        mediaStorageLocations.Add(SyncAppContext.Current.SyncEngine.MyriadDatabase.FileLocations.Media)

        Dim moreLocations = SyncAppContext.Current.SyncEngine.MyriadDatabase.FileLocations.AdditionalMediaLocations
        ' An extra location is checked only if some ByMediaID group starts inside its inclusive ID
        ' range. For example, a location covering 1000 to 1999 is included for a group starting at
        ' 1500 or 1999. A group starting at 900 does not include it, even if that group runs on
        ' into the range.
        For Each loc In moreLocations
            For Each grp In myActiveGroups
                If grp.MediaStartID >= loc.StartMediaId AndAlso grp.MediaStartID <= loc.EndMediaId Then
                    mediaStorageLocations.Add(loc.Path)
                    ' Leave after the first matching group so a location is added at most once per
                    ' pass.
                    Exit For
                End If
            Next
        Next
        ' Distinct uses ordinal, case-sensitive string equality. Paths that differ only in case or
        ' in a trailing slash stay separate and are each checked.
        mediaStorageLocations = mediaStorageLocations.Distinct.ToList

        'Now we have a list let's check none of them are blank!
        For Each loc In mediaStorageLocations
            ' The first missing folder stops the check and throws with that path. Folders after it
            ' are not examined.
            If IO.Directory.Exists(loc) = False Then
                Throw New CloudStateException(String.Format(My.Resources.SyncResources.MediaLocationValueCouldNotBeFoundLocalSyncCannotContinueText, loc), True)
            End If

            Dim fileInfo = New IO.DirectoryInfo(loc)
            If fileInfo.Root.FullName.ToUpper Like "[A-Z]:\" = False Then
            End If
        Next
    End Sub

    ''' <summary>
    ''' From Interface - Cannot cancel or shutdown in any other way when not running,stopped or stopping
    ''' </summary>
    Private Function CanExecuteCheckNow() As Boolean
        ' A check may start only while Running and when no other check is in progress. This
        ' prevents overlapping checks.
        Return _CheckingInProgress = False AndAlso Status = SyncProviderStatusEnum.Running
    End Function

End Class

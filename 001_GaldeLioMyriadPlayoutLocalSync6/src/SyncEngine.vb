' Hosts one sync run: holds the databases, the settings and a sync provider, and sends the
' provider's log events into a shared AppLog. It also opens an HTTP listener through OWIN. Callers
' first run LoadSettingsAsync, which loads the profile and sets SyncProvider, then Startup, which
' enables the provider. ShutdownAsync cancels and disposes the provider. StartupListener and
' ShutdownListener manage the web host separately, and the _isRunning flag is shared between the
' provider's Started and Stopped events and the start and shutdown methods.
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports System.Threading
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadSyncCore6
Imports Owin
Imports Microsoft.Owin.Cors
Imports Microsoft.Owin.Hosting

Public Class SyncEngine
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Fixed in the constructor; it decides whether a view model is built over the shared log.
    ''' </summary>
    Public ReadOnly EnableRecentHistory As Boolean

    ''' <summary>
    ''' Stays Nothing until Startup reaches ReadRegHacks; after that it is never Nothing, only
    ''' empty.
    ''' </summary>
    ReadOnly Property IgnoreSqlBackupFilenames As String()

    Sub New(enableHistory As Boolean)

        EnableRecentHistory = enableHistory
        _SharedLogging = New AppLog
        If enableHistory Then
            ' With history off, SharedLoggingViewModel stays Nothing, so UI code must allow for
            ' that.
            SharedLoggingViewModel = New AppLogViewModel(SharedLogging)
        End If

    End Sub


    Private _SyncDatabase As SyncDatabase
    Public Property SyncDatabase As SyncDatabase
        Get
            Return _SyncDatabase
        End Get
        Set(value As SyncDatabase)
            ' The event is raised only on a real change; the first assignment always raises it
            ' because the backing field starts as Nothing.
            If _SyncDatabase Is Nothing OrElse Not _SyncDatabase.Equals(value) Then
                _SyncDatabase = value
                NotifyPropertyChanged(NameOf(SyncDatabase))
            End If
        End Set
    End Property
    Private _LocalMyriadDatabase As MyriadDatabase
    Public Property LocalMyriadDatabase As MyriadDatabase
        Get
            Return _LocalMyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            If _LocalMyriadDatabase Is Nothing OrElse Not _LocalMyriadDatabase.Equals(value) Then
                _LocalMyriadDatabase = value
                NotifyPropertyChanged(NameOf(LocalMyriadDatabase))
            End If
        End Set
    End Property
    Private _MyriadDatabase As MyriadDatabase
    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                NotifyPropertyChanged(NameOf(MyriadDatabase))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because this field is WithEvents, assigning a new provider moves the Handles subscriptions
    ''' below off the old provider and onto the new one.
    ''' </summary>
    Private WithEvents _SyncProvider As SyncProviderBase
    Public Property SyncProvider As SyncProviderBase
        Get
            Return _SyncProvider
        End Get
        Set(value As SyncProviderBase)
            If _SyncProvider Is Nothing OrElse Not _SyncProvider.Equals(value) Then
                _SyncProvider = value
                ' Gives the provider a back-reference so it can reach this engine's databases and
                ' logging.
                _SyncProvider.SyncEngine = Me
                NotifyPropertyChanged(NameOf(SyncProvider))
            End If
        End Set
    End Property

    Private Sub _MediaSync_Started(sender As Object, e As EventArgs) Handles _SyncProvider.Started
        ' The provider can also report its own start and stop, so _isRunning follows the provider
        ' as well as Startup and ShutdownAsync.
        _isRunning = True
    End Sub

    Private Sub _MediaSync_Stopped(sender As Object, e As EventArgs) Handles _SyncProvider.Stopped
        _isRunning = False
    End Sub

    Private Sub _MediaSync_ItemSynced(sender As Object, logItem As AppLogItemStruct) Handles _SyncProvider.ItemSynced
        ' Synced items and plain log text both go into the same AppLog; its Add raises the events
        ' the UI listens to.
        SharedLogging.Add(logItem)
    End Sub

    Private Sub _MediaSync_LogText(sender As Object, logItem As AppLogItemStruct) Handles _SyncProvider.LogText
        SharedLogging.Add(logItem)
    End Sub

    Private _settings As New LocalSyncSettings
    Public Property Settings As LocalSyncSettings
        Get
            Return _settings
        End Get
        Set(value As LocalSyncSettings)
            If _settings Is Nothing OrElse Not _settings.Equals(value) Then
                _settings = value
                NotifyPropertyChanged(NameOf(Settings))
            End If
        End Set
    End Property

    Private _SharedLogging As AppLog 'this is where the SyncLib dumps events to be picked up by UI 
    Public ReadOnly Property SharedLogging As AppLog ' ReadOnly Property but used to add stuff internally with .Add (whereby the internal .List (Of) .Add does it,.e.g raises events etc)
        Get
            Return _SharedLogging
        End Get
    End Property

    Private _SharedLoggingViewModel As AppLogViewModel
    Public Property SharedLoggingViewModel As AppLogViewModel
        Get
            Return _SharedLoggingViewModel
        End Get
        Set(value As AppLogViewModel)
            If _SharedLoggingViewModel Is Nothing OrElse Not _SharedLoggingViewModel.Equals(value) Then
                _SharedLoggingViewModel = value
                NotifyPropertyChanged(NameOf(SharedLoggingViewModel))
            End If
        End Set
    End Property


    Private _WebAppHost As IDisposable
    Private _isRunning As Boolean

    Public Sub Startup(Optional force As Boolean = False)

        ' A second call while running does nothing, so Startup can be called repeatedly.
        If _isRunning Then Exit Sub

        ' Without loaded provider settings there is nothing to start; LoadSettingsAsync must
        ' succeed first.
        If _SyncProvider?.Settings Is Nothing Then Exit Sub

        ___BRDebug.EnterMethod2()

        'At final running app get actual override
        ReadRegHacks()

        If force OrElse _SyncProvider.Settings.AutoStart Then
            _SyncProvider.IsEnabled = True
            ' Set only when the provider is enabled, so a later Startup(True) can still enable it.
            _isRunning = True
        End If

        ___BRDebug.ExitMethod2()
    End Sub

    Private Sub ReadRegHacks()
        Dim toIgnoreList = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\WOW6432Node\GaldeLio\Profiles\(Shared)\Myriad v6\PlayoutBackup", "IgnoreSqlBackupNames", "")
        ' A non-empty value is split on "|", for example "a.bak|b.bak" gives {"a.bak", "b.bak"};
        ' an empty or missing value gives an empty array.
        If toIgnoreList > "" Then
            _IgnoreSqlBackupFilenames = Split(toIgnoreList, "|").ToArray()
        Else
            _IgnoreSqlBackupFilenames = New String() {}
        End If
    End Sub

    Public Function StartupListener(silentMode As Boolean) As Boolean

        ___BRDebug.EnterMethod2()
        ' Returns True at once if a host already exists, so the listener is never started twice.
        If _WebAppHost Is Nothing Then
            Dim _runningPort As Integer = 9180
            Dim _runningAddress As String = $"http://+:{_runningPort.ToString}/"
            ' The service URL adds the shared base path and a trailing slash to the listener root
            ' built from the fixed port.
            Dim _serviceAddress As String = _runningAddress & $"{SharedFn.PlayoutLocalSyncServiceBasePath}" & "/"
            Dim _cORSGroupName As String = ___BRGeneral.GetEveryoneSecurityGroupName()

            Try

                _WebAppHost = WebApp.Start(Of StartupWebApp)(_serviceAddress)


            Catch ex As Exception When TypeOf (ex?.InnerException) Is System.Net.HttpListenerException

                ___BRDebug.ReportError("starting the WebApp HTTP listener", ex, True, False)
                ' Silent mode never prompts; it just reports failure.
                If silentMode Then
                    ___BRDebug.ExitMethod2(, "Failed")
                    Return False
                End If
                If Firewall.PromptForFirewallFix(_runningAddress, _cORSGroupName) Then
                    If Firewall.SetupFirewallOptions(_runningAddress, {_runningPort}.ToList(), silentMode) Then
                        Try
                            ' One retry only, after the firewall setup succeeds; a second failure
                            ' shows HTTP service information and gives up.
                            _WebAppHost = WebApp.Start(Of StartupWebApp)(_serviceAddress)
                        Catch ex2 As Exception
                            ___BRDebug.ReportError(Localisation.My.Resources.GeneralResources.RequestWebListenerForHTTPRequestsErrorText, ex2, silentMode)
                            Firewall.DisplayHttpServiceInformation(_runningPort)
                            ___BRDebug.ExitMethod2(, "retry Failed")
                            Return False
                        End Try
                    Else
                        ___BRDebug.ExitMethod2(, "Failed to SetupNetShOptions")
                        Return False
                    End If
                Else
                    ' Declining skips the retry, and the method reports failure with no host running.
                    ___BRDebug.Append("User declined to try NETSH running automatically")
                    ___BRDebug.ExitMethod2(, "Failed")
                    Return False
                End If

            Catch ex As Exception
                ___BRDebug.ReportError(MyriadSyncCore6.My.Resources.SyncResources.OpeningCommsChannelToListenForConnectionsErrorText, ex, False)
                ___BRDebug.ExitMethod2(, "Failed")
                Return False
            End Try

        End If
        ___BRDebug.ExitMethod2()
        Return True

    End Function

    Public Sub ShutdownListener()

        ___BRDebug.EnterMethod2()
        If _WebAppHost IsNot Nothing Then
            Try
                ' Errors from Dispose are swallowed, and the Finally always clears the field so a
                ' later StartupListener can build a new host.
                _WebAppHost?.Dispose()
            Catch ex As Exception
                'ignore
            Finally
                _WebAppHost = Nothing
            End Try
        End If

        ___BRDebug.ExitMethod2()
    End Sub


    Public Async Function LoadSettingsAsync(silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2()

        ' Settings are loaded only when a database is open; otherwise the method returns False
        ' without touching Settings.
        If MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
            Return False
        End If

        'Load the sync settings at start of the listening thread 
        Dim loaded As Boolean = Await Settings.LoadProfileAsync(SyncAppContext.Current.SharedSettings.ProfileName, True, silentMode)
        ' Assigning through the property hooks up the provider's events and its SyncEngine
        ' back-reference; on failure the old provider is kept.
        If loaded Then SyncProvider = Settings.SyncProvider

        ___BRDebug.ExitMethod2()

        Return loaded

    End Function

    Public Async Function ShutdownAsync() As Task
        ' Does nothing unless running, and the flag is cleared before the awaits, so a second call
        ' during shutdown returns at once.
        If Not _isRunning Then Exit Function

        ___BRDebug.EnterMethod2()
        _isRunning = False
        ' Cancel comes before the awaited shutdown so that any work in progress stops first; the
        ' provider is disposed last.
        _SyncProvider?.Cancel()
        Await _SyncProvider?.ShutdownAsync()
        _SyncProvider.Dispose()
        ___BRDebug.ExitMethod2()
    End Function

#Region "Handle PropertyChanged events"

    ''' <summary>
    ''' Every changing property setter above goes through here to raise PropertyChanged with its own
    ''' name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        ' Raise the event
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

#End Region


End Class

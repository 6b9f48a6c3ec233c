' Keeps a SignalR client connection to an encoder management hub and mirrors its encoders and
' settings into bindable properties. CheckConnectionAsync builds the HubConnection and proxy on
' demand under a lock, and registers handlers for pushed levels, now-playing, log, streaming and
' status updates; each handler finds the matching EncoderConnectionProxy by guid. When the
' connection reaches Connected, the state handler reloads ServerSettings, the encoder list and
' each encoder's recent events, then refreshes command states on the dispatcher. ShouldBeConnected
' records intent: ConnectInternalAsync sets it, Disconnect clears it, and the Closed handler
' reconnects only while it is set. Each request method calls CheckConnectionAsync before invoking
' the hub and returns Nothing or False on failure.
Imports System.ComponentModel
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.Multimedia6
Imports GaldeLio.Common6
Imports Microsoft.AspNet.SignalR.Client
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports Prism.Commands
Imports System.Collections.ObjectModel
Imports GaldeLio.Encoder1.Core.IEncoderManager
Imports System.Web.Http.Controllers
Imports System.Runtime.Remoting.Messaging

Namespace Connections
    Public Class ServiceConnectionProxy
        Implements INotifyPropertyChanged
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Friend so that other types in the assembly can raise change notifications for this
        ''' object.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _ServiceLocation As String
        Public Property ServiceLocation As String
            Get
                Return _ServiceLocation
            End Get
            Set(value As String)
                ' When the stored value is Nothing, the event is raised even if the new value is
                ' also Nothing. A change here does not rebuild an existing connection, because the
                ' location is only read when CheckConnectionAsync creates a new HubConnection.
                If _ServiceLocation Is Nothing OrElse Not _ServiceLocation.Equals(value) Then
                    _ServiceLocation = value
                    NotifyPropertyChanged(NameOf(ServiceLocation))
                End If
            End Set
        End Property

        ''' <summary>
        ''' With connectNow set, ConnectAsync runs as an Async Sub, so the constructor returns
        ''' before the connection has started.
        ''' </summary>
        Public Sub New(serviceLocation As String, connectNow As Boolean)
            _ServiceLocation = serviceLocation

            If connectNow Then
                ConnectAsync()
            End If
        End Sub

        ''' <summary>
        ''' WithEvents lets the Handles clauses below follow whichever HubConnection is assigned
        ''' here; setting the field to Nothing detaches them from the old instance.
        ''' </summary>
        Private WithEvents _Connection As HubConnection
        ''' <summary>
        ''' Guards the creation and clearing of _Connection, so that only one HubConnection is built
        ''' at a time.
        ''' </summary>
        Private ReadOnly _ConnectionLockObject As New Object
        ''' <summary>
        ''' Seconds to wait before the next reconnect attempt. An explicit connect, Reconnected or a
        ''' Connected state resets it to 0.
        ''' </summary>
        Private _RetryDelaySeconds As Integer = 0
        Private Const RETRYDELAY_MAX As Integer = 10
        ''' <summary>
        ''' Created together with _Connection and cleared when the connection closes, so hub calls
        ''' must follow a successful CheckConnectionAsync.
        ''' </summary>
        Friend HubProxy As IHubProxy
        ''' <summary>
        ''' Clears the field first so that the next CheckConnectionAsync builds a fresh connection.
        ''' The old one is stopped and disposed on the thread pool, so this handler is not blocked
        ''' by the shutdown.
        ''' </summary>
        Private Async Sub _Connection_Closed() Handles _Connection.Closed
            HubProxy = Nothing
            ' The local copy is captured before the field is cleared, because the background task
            ' still needs the old instance.
            Dim connection = _Connection
            SyncLock _ConnectionLockObject
                _Connection = Nothing
            End SyncLock
            If connection IsNot Nothing Then
                Task.Run(Sub()
                             Try
                                 connection.Stop(TimeSpan.FromSeconds(1))
                             Catch ex As Exception
                             Finally
                                 Try
                                     connection.Dispose()
                                 Catch ex As Exception

                                 End Try
                                 connection = Nothing
                             End Try
                         End Sub)
            End If
            ' Each consecutive close adds a second to the delay, capped at RETRYDELAY_MAX. For
            ' example, three failed attempts wait 1, 2 and then 3 seconds, and later attempts wait
            ' 10. A Connected state resets the counter, so after a successful reconnect the next
            ' drop waits 1 second again.
            If ShouldBeConnected Then
                ' The connection was closed abnormally, try re-opening it after a short delay
                If _RetryDelaySeconds < RETRYDELAY_MAX Then _RetryDelaySeconds += 1

                Await Task.Delay(TimeSpan.FromSeconds(_RetryDelaySeconds))
                Await ConnectInternalAsync()
            End If
        End Sub
        ''' <summary>
        ''' Returns False only when ServiceLocation is empty or whitespace, and True otherwise, even
        ''' when an existing connection is not yet up. Only the caller that created the connection
        ''' awaits Start. Start runs outside the lock because Visual Basic does not allow Await
        ''' inside a SyncLock block.
        ''' </summary>
        Private Async Function CheckConnectionAsync() As Task(Of Boolean)
            If String.IsNullOrWhiteSpace(_ServiceLocation) Then Return False
            Dim newConnection As HubConnection = Nothing
            SyncLock _ConnectionLockObject
                If _Connection Is Nothing Then
                    Dim qsDic = New Dictionary(Of String, String)
                    ' Query-string values sent with every connection request; AppId is the running
                    ' assembly's name.
                    qsDic("AppId") = My.Application?.Info?.AssemblyName
                    qsDic("authSecret") = "YOUR_AUTH_SECRET"
                    ' The hub address comes from Utilities.GetServiceAddress, given
                    ' ServiceLocation and 6999.
                    _Connection = New HubConnection(Utilities.GetServiceAddress(_ServiceLocation, 6999), qsDic)
                    HubProxy = _Connection.CreateHubProxy("EncoderManager")
                    ' The handlers are registered before Start so that no early push is missed.
                    ' Method names come from NameOf on IEncoderManager members, so they stay in
                    ' step with that interface's names.
                    HubProxy.On(Of String, EncoderLevels)(NameOf(IEncoderManager.LevelsChanged), AddressOf LevelsChangedNotification)
                    HubProxy.On(Of String, String, String, String)(NameOf(IEncoderManager.NowPlayingChanged), AddressOf EncoderNowPlayingNotification)
                    HubProxy.On(Of String, List(Of EventLogItem))(NameOf(IEncoderManager.NewLogEvents), AddressOf NewLogEventsNotification)
                    HubProxy.On(Of String, Boolean)(NameOf(IEncoderManager.IsStreamingChanged), AddressOf EncoderIsStreamingNotification)
                    HubProxy.On(Of String, EncoderInfo.EncoderStatus)(NameOf(IEncoderManager.StatusChanged), AddressOf EncoderStatusChangedNotification)
                    newConnection = _Connection
                End If
            End SyncLock
            If newConnection IsNot Nothing Then
                Await newConnection.Start()
            End If
            Return True
        End Function
        Private Async Sub ConnectAsync()
            _RetryDelaySeconds = 0
            Await ConnectInternalAsync()
        End Sub
        ''' <summary>
        ''' Pushes for an unknown guid are dropped, for example those arriving before
        ''' UpdateServerInfoAsync has loaded the encoder list.
        ''' </summary>
        Private Sub LevelsChangedNotification(encoderGuid As String, encLevels As EncoderLevels)
            Dim encoderConnection = GetEncoderConnectionByGuid(encoderGuid)
            If encoderConnection IsNot Nothing Then
                encoderConnection.Levels = New LevelsStructure(encLevels.LeftLevel, encLevels.RightLevel)
            End If
        End Sub
        Private _ConnectionStatus As ConnectionState
        Public Property ConnectionStatus As ConnectionState
            Get
                Return _ConnectionStatus
            End Get
            Private Set(value As ConnectionState)
                ' The typed ConnectionStatusChanged event fires before the PropertyChanged
                ' notification.
                If Not _ConnectionStatus.Equals(value) Then
                    _ConnectionStatus = value
                    RaiseEvent ConnectionStatusChanged(Me, _ConnectionStatus)
                    NotifyPropertyChanged(NameOf(ConnectionStatus))
                End If
            End Set
        End Property
        Public Event ConnectionStatusChanged As Action(Of ServiceConnectionProxy, ConnectionState)
        Private Sub _Connection_Reconnecting() Handles _Connection.Reconnecting
        End Sub
        ''' <summary>
        ''' Resetting the delay here means any later retry from the Closed handler starts from 1
        ''' second.
        ''' </summary>
        Private Sub _Connection_Reconnected() Handles _Connection.Reconnected
            _RetryDelaySeconds = 0
        End Sub
        Private Sub _Connection_Error(obj As Exception) Handles _Connection.Error
        End Sub
        Private _ShouldBeConnected As Boolean
        Public Property ShouldBeConnected As Boolean
            Get
                Return _ShouldBeConnected
            End Get
            Private Set(value As Boolean)
                If Not _ShouldBeConnected.Equals(value) Then
                    _ShouldBeConnected = value
                    NotifyPropertyChanged(NameOf(ShouldBeConnected))
                End If
            End Set
        End Property
        ''' <summary>
        ''' Reads _Connection without the lock; a Nothing field counts as not connected.
        ''' </summary>
        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _Connection IsNot Nothing AndAlso _Connection.State = ConnectionState.Connected
            End Get
        End Property
        ''' <summary>
        ''' Prism re-evaluates CanConnect only when RaiseCanExecuteChanged is called, which the
        ''' StateChanged handler does on the dispatcher.
        ''' </summary>
        Private _ConnectCommand As DelegateCommand = New DelegateCommand(AddressOf ConnectAsync, AddressOf CanConnect)
        Public ReadOnly Property ConnectCommand As DelegateCommand
            Get
                Return _ConnectCommand
            End Get
        End Property
        Private Function CanConnect() As Boolean
            Return Not IsConnected
        End Function
        Private _DisconnectCommand As DelegateCommand = New DelegateCommand(AddressOf Disconnect, AddressOf CanDisconnect)
        Public ReadOnly Property DisconnectCommand As DelegateCommand
            Get
                Return _DisconnectCommand
            End Get
        End Property
        Private Function CanDisconnect() As Boolean
            Return IsConnected
        End Function
        ''' <summary>
        ''' ShouldBeConnected is cleared first, so a Closed event raised while stopping does not
        ''' schedule a reconnect. Stop is skipped when the connection is already Disconnected. The
        ''' Finally block disposes and clears the field even if Stop throws.
        ''' </summary>
        Private Sub Disconnect()
            EnterMethod2(DebugMode.Detailed, "")
            ShouldBeConnected = False
            Try
                SyncLock _ConnectionLockObject
                    If _Connection IsNot Nothing AndAlso _Connection.State <> ConnectionState.Disconnected Then
                        _Connection?.Stop(TimeSpan.FromSeconds(2))
                    End If
                End SyncLock
            Catch ex As Exception

            Finally
                ExitMethod2(DebugMode.Detailed, "")
                SyncLock _ConnectionLockObject
                    _Connection?.Dispose()
                    _Connection = Nothing
                End SyncLock
            End Try
        End Sub
        Private _ServerSettings As ServerSettings
        Public Property ServerSettings As ServerSettings
            Get
                Return _ServerSettings
            End Get
            Set(value As ServerSettings)
                If _ServerSettings Is Nothing OrElse Not _ServerSettings.Equals(value) Then
                    _ServerSettings = value
                    NotifyPropertyChanged(NameOf(ServerSettings))
                End If
            End Set
        End Property
        Private _AllEncodersInfo As List(Of EncoderConnectionProxy)
        Public Property AllEncodersInfo As List(Of EncoderConnectionProxy)
            Get
                Return _AllEncodersInfo
            End Get
            Private Set(value As List(Of EncoderConnectionProxy))
                ' List(Of T) compares by reference, so every new list built by
                ' UpdateServerInfoAsync raises both notifications, even when its contents match
                ' the old list.
                If _AllEncodersInfo Is Nothing OrElse Not _AllEncodersInfo.Equals(value) Then
                    _AllEncodersInfo = value
                    NotifyPropertyChanged(NameOf(AllEncodersInfo))
                    RaiseEvent EncodersInformationUpdated(Me, EventArgs.Empty)
                End If
            End Set
        End Property
        Public Event EncodersInformationUpdated(ByVal sender As ServiceConnectionProxy, ByVal e As EventArgs)
        ''' <summary>
        ''' Matches guids case-insensitively with the invariant culture and takes the first match.
        ''' Returns Nothing when the list is not loaded or no entry matches; Nothing entries and
        ''' missing EncoderInfo are skipped through the null-conditionals.
        ''' </summary>
        Friend Function GetEncoderConnectionByGuid(guid As String) As EncoderConnectionProxy
            Return AllEncodersInfo?.Where(
                                     Function(e)
                                         Return String.Equals(e?.EncoderInfo?.Guid, guid, StringComparison.InvariantCultureIgnoreCase)
                                     End Function).FirstOrDefault
        End Function
        ''' <summary>
        ''' Writes the three fields on EncoderInfo directly, without going through DispatchService,
        ''' unlike the log handler.
        ''' </summary>
        Private Sub EncoderNowPlayingNotification(encoderGuid As String, nowPlayingSimple As String, nowPlayingTitle As String, nowPlayingArtist As String)
            Dim encoderConnection = GetEncoderConnectionByGuid(encoderGuid)
            If encoderConnection IsNot Nothing Then
                encoderConnection.EncoderInfo.NowPlayingSimple = nowPlayingSimple
                encoderConnection.EncoderInfo.NowPlayingTitle = nowPlayingTitle
                encoderConnection.EncoderInfo.NowPlayingArtist = nowPlayingArtist
            End If
        End Sub
        Private Sub EncoderIsStreamingNotification(encoderGuid As String, isStreaming As Boolean)
            Dim encoderConnection = GetEncoderConnectionByGuid(encoderGuid)
            If encoderConnection IsNot Nothing Then
                encoderConnection.EncoderInfo.IsStreaming = isStreaming
            End If
        End Sub
        ''' <summary>
        ''' EncoderStatusChanged is raised only for known encoders, after EncoderInfo.Status has
        ''' been updated.
        ''' </summary>
        Private Sub EncoderStatusChangedNotification(encoderGuid As String, newStatus As EncoderInfo.EncoderStatus)
            Dim encoderConnection = GetEncoderConnectionByGuid(encoderGuid)
            If encoderConnection IsNot Nothing Then
                encoderConnection.EncoderInfo.Status = newStatus
                RaiseEvent EncoderStatusChanged(encoderConnection, newStatus)
            End If
        End Sub
        Public Event EncoderStatusChanged As Action(Of EncoderConnectionProxy, EncoderInfo.EncoderStatus)
        ''' <summary>
        ''' Appends on the dispatcher, then trims the oldest entries while 3000 or more remain. For
        ''' example, 2990 existing plus 20 new gives 3010, so 11 are removed from the front, leaving
        ''' 2999.
        ''' </summary>
        Private Sub NewLogEventsNotification(encoderGuid As String, newEvents As List(Of EventLogItem))
            If newEvents Is Nothing OrElse newEvents.Count = 0 Then Return
            Dim encoderConnection = GetEncoderConnectionByGuid(encoderGuid)
            If encoderConnection IsNot Nothing Then
                SyncLock encoderConnection.RecentEvents
                    DispatchService.Invoke(
                    Sub()
                        encoderConnection.RecentEvents.AddRange(newEvents)
                        While encoderConnection.RecentEvents.Count >= 3000
                            encoderConnection.RecentEvents.RemoveAt(0)
                        End While
                    End Sub)
                End SyncLock
            End If
        End Sub
        ''' <summary>
        ''' On Connected, the delay resets and UpdateServerInfoAsync completes before commands are
        ''' refreshed. This way the start and stop commands re-evaluated here belong to the newly
        ''' built encoder proxies. Errors from the dispatcher call are swallowed.
        ''' </summary>
        Private Async Sub _Connection_StateChanged(newState As StateChange) Handles _Connection.StateChanged
            ConnectionStatus = newState.NewState

            If newState.NewState = ConnectionState.Connected Then
                _RetryDelaySeconds = 0
                Await UpdateServerInfoAsync()
            End If
            NotifyPropertyChanged(NameOf(IsConnected))
            Try
                DispatchService.Invoke(
                    Sub()
                        ConnectCommand.RaiseCanExecuteChanged()
                        DisconnectCommand.RaiseCanExecuteChanged()
                        AllEncodersInfo?.ForEach(
                            Sub(e)
                                e.StopEncoderCommand.RaiseCanExecuteChanged()
                                e.StartEncoderCommand.RaiseCanExecuteChanged()
                            End Sub)
                    End Sub)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' ShouldBeConnected is set before the attempt, so intent is recorded even if Start throws.
        ''' The catch keeps the exception from escaping into the Async Sub callers, ConnectAsync and
        ''' the Closed handler.
        ''' </summary>
        Private Async Function ConnectInternalAsync() As Task
            EnterMethod2(DebugMode.Detailed, "")
            ShouldBeConnected = True
            Try
                If Not Await CheckConnectionAsync() Then
                    ' Do nothing
                End If
            Catch ex As Exception
            Finally
                ExitMethod2(DebugMode.Detailed, "")
            End Try

        End Function
        ''' <summary>
        ''' Runs three stages with separate error handling, so a failure in one does not skip the
        ''' others. A failed settings read yields Nothing from GetServerSettingsAsync, and
        ''' ServerSettings is then set to a new default instance.
        ''' </summary>
        Friend Async Function UpdateServerInfoAsync() As Task
            ' Try to update the information
            Try
                ' Try to get the latest server settings
                Dim newSettings As ServerSettings = Await GetServerSettingsAsync(True)
                If newSettings Is Nothing Then newSettings = New ServerSettings
                ServerSettings = newSettings
            Catch ex As Exception
            End Try
            ' Try to get the latest encoder information
            Try
                ' Calls HubProxy directly, without CheckConnectionAsync, because this runs once
                ' the connection is already Connected.
                Dim newEncodersInfo As List(Of EncoderInfo) = Await HubProxy.Invoke(Of List(Of EncoderInfo))(NameOf(IEncoderManager.GetAllEncodersInfo))
                If newEncodersInfo IsNot Nothing Then
                    If newEncodersInfo IsNot Nothing Then
                        ' The old list is replaced only when the hub returns one; each EncoderInfo
                        ' is wrapped in a new proxy that points back to this connection.
                        AllEncodersInfo = newEncodersInfo.Select(
                        Function(r)
                            Return New EncoderConnectionProxy With {
                                .EncoderInfo = r,
                                .ServiceConnectionProxy = Me
                            }
                        End Function).ToList
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Add historic log events
            If AllEncodersInfo IsNot Nothing AndAlso AllEncodersInfo.Count > 0 Then
                For Each encoderInfo In AllEncodersInfo
                    Try

                        ' History is loaded per encoder, and RecentEvents is replaced only when it
                        ' returns a non-empty list. One encoder's failure does not stop the loop.
                        Dim recentEvents As List(Of EventLogItem) = Await encoderInfo.GetRecentEventsAsync(Integer.MaxValue)
                        If recentEvents IsNot Nothing AndAlso recentEvents.Count > 0 Then
                            encoderInfo.RecentEvents = New ObservableCollection(Of EventLogItem)(recentEvents)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Function
        ''' <summary>
        ''' The outer catch covers connection failures such as Start throwing, and the inner one
        ''' covers the hub call; each reports with its own message and honours silentMode. Returns
        ''' False for an empty location, a Nothing result or any error.
        ''' </summary>
        Friend Async Function SetNowPlayingByExternalReferenceAsync(externalReference As String, title As String, artist As String, silentMode As Boolean) As Task(Of Boolean)
            Try
                If Not Await CheckConnectionAsync() Then Return False
                Try
                    Dim result = Await HubProxy.Invoke(Of IEncoderManager.BooleanResult)(NameOf(IEncoderManager.SetNowPlayingByExternalReference), externalReference, title, artist)
                    If result IsNot Nothing Then
                        Return result.Result
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    ReportError(String.Format(My.Resources.InternetResources.SendingNowPlayingInformationToEncoder0Text, externalReference), ex, silentMode, False)
                    ExitMethod2(DebugMode.Detailed, "Failed")
                    Return False
                End Try
            Catch ex As Exception
                ReportError(String.Format(My.Resources.InternetResources.CheckingConnectionToEncoder0Text, externalReference), ex, silentMode, False)
                ExitMethod2(DebugMode.Detailed, "Failed")
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Hub call errors return Nothing without a report; only connection failures go to
        ''' ReportError.
        ''' </summary>
        Friend Async Function GetServerSettingsAsync(silentMode As Boolean) As Task(Of ServerSettings)
            Try
                Dim connected As Boolean = Await CheckConnectionAsync()
                If Not connected Then Return Nothing
                Try
                    Return Await HubProxy.Invoke(Of ServerSettings)(NameOf(IEncoderManager.GetServerSettings))
                Catch ex As Exception
                    Return Nothing
                End Try
            Catch ex As Exception
                ReportError(My.Resources.InternetResources.ReadingSettingsFromEncoderServiceText, ex, silentMode, False)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Settings without an Encoders list are refused before any connection attempt.
        ''' </summary>
        Friend Async Function WriteServerSettingsAsync(settings As ServerSettings, silentMode As Boolean) As Task(Of Boolean)
            If settings?.Encoders Is Nothing Then Return False
            Try
                Dim connected As Boolean = Await CheckConnectionAsync()
                If Not connected Then Return False
                Try
                    Dim result = Await HubProxy.Invoke(Of IEncoderManager.BooleanResult)(NameOf(IEncoderManager.SetServerSettings), settings)
                    ' Visual Basic compares a Nothing string as empty, so a Nothing message is not
                    ' reported. ExceptionMessage takes precedence over FailMessage, and Result is
                    ' returned whether or not a message was reported.
                    If result.ExceptionMessage > "" Then
                        ReportError(My.Resources.InternetResources.SavingEncoderServicesSettingsText, result.ExceptionMessage, silentMode, False)
                    ElseIf result.FailMessage > "" Then
                        ReportError(My.Resources.InternetResources.SavingEncoderServicesSettingsText, result.FailMessage, silentMode, False)
                    End If
                    Return result.Result
                Catch ex As Exception
                    Return False
                End Try
            Catch ex As Exception
                ReportError(My.Resources.InternetResources.WritingEncoderServicesSettingsToEncoderServiceText, ex, silentMode, False)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns False when the location is empty, the hub returns Nothing or the call fails;
        ''' only connection failures are reported.
        ''' </summary>
        Friend Async Function ReReadLicenseAsync(silentMode As Boolean) As Task(Of Boolean)
            Try
                Dim connected = Await CheckConnectionAsync()
                If Not connected Then Return False
                Try
                    Dim result = Await HubProxy.Invoke(Of IEncoderManager.BooleanResult)(NameOf(IEncoderManager.ReReadLicense))
                    If result Is Nothing Then
                        Return False
                    End If
                    Return result.Result
                Catch ex As Exception
                    Return False
                End Try
            Catch ex As Exception
                ReportError(My.Resources.InternetResources.RequestingEncoderServiceToReReadItsLicenseDetailsText, ex, silentMode, False)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns Nothing when the location is empty or the hub call fails, and also when
        ''' connecting fails, which is the only case reported through ReportError.
        ''' </summary>
        Friend Async Function GetAllWaveInDevicesAsync(silentMode As Boolean) As Task(Of List(Of IEncoderManager.WaveDeviceInfo))
            Try
                Dim connected As Boolean = Await CheckConnectionAsync()
                If Not connected Then Return Nothing
                Try
                    Return Await HubProxy.Invoke(Of List(Of WaveDeviceInfo))(NameOf(IEncoderManager.GetWaveInDevices))
                Catch ex As Exception
                    Return Nothing
                End Try
            Catch ex As Exception
                ReportError(My.Resources.InternetResources.ReadingInputDeviceListFromEncoderServiceText, ex, silentMode, False)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace

' Keeps a SignalR hub connection to an OCP station manager for one station, pushes playout
' information to it, and receives log events and output status back. RequestConnection marks the
' connection as wanted and starts CheckConnectionAsync, which builds the HubConnection and proxy,
' wires the two callbacks and starts it. The StateChanged handler then registers for the station's
' callbacks, sends controller location and pushes everything through SendAllInfoAsync. When the
' connection closes it is disposed in the background and, if this instance is the on-air
' controller, rebuilt after a delay that grows one second per attempt up to ten. Every send method
' goes through CheckConnectionAsync first, so a missing connection is recreated on demand, and a
' semaphore lets only one caller build it at a time.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Ocp.Station
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.Ocp
Imports GaldeLio.MyriadMediaEngineCore6
Imports Microsoft.AspNet.SignalR.Client

Namespace Connections

  Public Class Ocp6Connection
    Inherits MyriadConnectionBase
    Implements IOcp6Callback

    ''' <summary>
    ''' Holds the base Connection Type for this connection...
    ''' </summary>
    Private _ConnectionType As ConnectionTypeEnum = ConnectionTypeEnum.OCP6
    ''' <summary>
    ''' Overrides the base Connection Type for this connection...
    ''' It gets the type of connection...
    ''' </summary>
    Public Overrides ReadOnly Property ConnectionType As ConnectionTypeEnum
      Get
        Return _ConnectionType
      End Get
    End Property

    ''' <summary>
    ''' Never reassigned in this class, so IsBasicConnection always reports False for this
    ''' connection type.
    ''' </summary>
    Private _IsBasicConnection As Boolean = False
    Public Overrides ReadOnly Property IsBasicConnection As Boolean
      Get
        Return _IsBasicConnection
      End Get
    End Property

  ''' <summary>
  ''' Describes the type of server that will accept the connection.
  ''' In other words we can have a OCP6 server that a BR Mobile can connect to. and so on...
  ''' </summary>
    Public Overrides ReadOnly Property ServerInformation As String
      Get
        Return "BR Encoder"
      End Get
    End Property

    ''' <summary>
    ''' The specific settings object associated with this connection. (has stationID, enabled...)
    ''' </summary>
    Private _OCPSettings As OcpSettings
    Protected Overrides Sub DoSettingsChangedWork()
      ' TryCast gives Nothing when the settings are not OcpSettings; CheckConnectionAsync then
      ' returns False at once, and every StationReference read through ?. yields Nothing, so each
      ' send method exits early.
      _OCPSettings = TryCast(_Settings, OcpSettings)   'get a cast option
    End Sub

    ''' <summary>
    ''' Only the station id is known here; the OCP settings arrive later through
    ''' DoSettingsChangedWork.
    ''' </summary>
    Public Sub New(stationId As Integer)
      MyBase.New(stationId)

    End Sub


#Region "Connecting to the server"

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses follow whatever HubConnection is assigned;
    ''' setting it to Nothing detaches them from the old instance.
    ''' </summary>
    Private WithEvents _Connection As HubConnection
    ''' <summary>
    ''' Serialises creating the connection and proxy in CheckConnectionAsync against stopping it in
    ''' ReleaseConnectionAsync.
    ''' </summary>
    Private ReadOnly _ConnectionLockObject As New Object()
    ''' <summary>
    ''' Created together with _Connection and cleared in _Connection_Closed; send methods call it
    ''' only after CheckConnectionAsync has returned True.
    ''' </summary>
    Friend HubProxy As IHubProxy

    ''' <summary>
    ''' Back-off used by _Connection_Closed: successive closes wait 1, 2, 3 … seconds, then stay at
    ''' RETRYDELAY_MAX. RequestConnection, Reconnected and a Connected state reset it to 0.
    ''' </summary>
    Private _RetryDelaySeconds As Integer = 0
    Const RETRYDELAY_MAX As Integer = 10

    ''' <summary>
    ''' The client's own reconnect succeeded, so the next close starts the back-off again from one
    ''' second.
    ''' </summary>
    Private Sub _Connection_Reconnected() Handles _Connection.Reconnected
      _RetryDelaySeconds = 0
    End Sub
    Private Sub _Connection_Reconnecting() Handles _Connection.Reconnecting

    End Sub
    Private Sub _Connection_Error(obj As Exception) Handles _Connection.[Error]

    End Sub

    Private _OcpConnectionStatus As ConnectionState

    Public Event OcpConnectionStatusChanged As Action(Of Ocp6Connection, ConnectionState)


    Public Property OcpConnectionStatus As ConnectionState
      Get
        Return _OcpConnectionStatus
      End Get
      Private Set(value As ConnectionState)
        ' Acts only on a real change; IsConnected is updated before the event is raised, so
        ' listeners read a value that matches the new state. Only Connected maps to True.
        If Not _OcpConnectionStatus.Equals(value) Then
          _OcpConnectionStatus = value

          Select Case _OcpConnectionStatus
            Case ConnectionState.Connected
              IsConnected = True
            Case ConnectionState.Connecting, ConnectionState.Reconnecting
              IsConnected = False
            Case ConnectionState.Disconnected
              IsConnected = False

          End Select

          'pass event on...
          RaiseEvent OcpConnectionStatusChanged(Me, _OcpConnectionStatus)

          NotifyPropertyChanged("OcpConnectionStatus")
        End If
      End Set
    End Property

    ''' <summary>
    ''' One permit: at most one CheckConnectionAsync can test or build the connection at a time;
    ''' others wait up to five seconds and then give up.
    ''' </summary>
    Private _ConnectingSemaphore As New SemaphoreSlim(1)
    Private _ServiceLocation As String
    Public Property ServiceLocation As String
      Get
        Return _ServiceLocation
      End Get
      Set(value As String)
        ' The Nothing test comes first because calling Equals on a Nothing field would throw.
        If _ServiceLocation Is Nothing OrElse Not _ServiceLocation.Equals(value) Then
          _ServiceLocation = value
          NotifyPropertyChanged("ServiceLocation")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Returns True as soon as the connection check has been started, not when the hub is
    ''' connected. An empty address or disabled settings return False without setting
    ''' IsConnectionRequested.
    ''' </summary>
    Public Overrides Function RequestConnection(silentMode As Boolean) As Boolean
      Using debug = New DebugMethod(DebugMode.OCP)

        With Settings
          'Check we're configured for connection
          If .EffectiveComputerAddress = "" Then Return False
          If Not .EffectiveEnabled Then Return False

          _RetryDelaySeconds = 0

          IsConnectionRequested = True

          Try
            'does not block
            CheckConnectionAsync()
            Return True
          Catch ex As Exception
            ReportError("connecting to Myriad OCP", If(ex.InnerException, ex))
            Return False
          End Try
        End With

      End Using

    End Function

    ''' <summary>
    ''' Server callback. The events are appended through DispatchService so the observable
    ''' collection changes there, then the oldest entries are dropped until fewer than 3000 remain:
    ''' 2990 held plus 20 new gives 3010, so 11 are removed, leaving 2999. Nothing or an empty list
    ''' changes nothing.
    ''' </summary>
    Public Sub NewLogEvents(stationReference As String, events As List(Of AppLogItemStruct)) Implements IOcp6Callback.NewLogEvents
      If events Is Nothing OrElse events.Count = 0 Then Exit Sub

      SyncLock RecentEvents
        DispatchService.Invoke(Sub()
                                 RecentEvents.AddRange(events)
                                 While RecentEvents.Count >= 3000
                                   RecentEvents.RemoveAt(0)
                                 End While
                               End Sub)
      End SyncLock

    End Sub

    ''' <summary>
    ''' Same caption rules as the registration result: Disabled, Ready and Inactive clear the
    ''' caption, NoCallsign shows its description only when ShowOCPWarnings is set, and every other
    ''' status shows its description.
    ''' </summary>
    Public Sub StatusChanged(stationReference As String, newStatus As OcpStationOutputsStatusEnum) Implements IOcp6Callback.StatusChanged
      OcpStationStatus = newStatus
      Select Case newStatus
        Case OcpStationOutputsStatusEnum.Disabled, OcpStationOutputsStatusEnum.Ready, OcpStationOutputsStatusEnum.Inactive
          ConnectionStatusIssueCaption = Nothing
        Case OcpStationOutputsStatusEnum.NoCallsign
          If _OCPSettings.ShowOCPWarnings Then
            ConnectionStatusIssueCaption = newStatus.EnumDescription
          Else
            ConnectionStatusIssueCaption = Nothing
          End If
        Case Else
          ConnectionStatusIssueCaption = newStatus.EnumDescription
      End Select
    End Sub

    Private _RecentEvents As ObservableCollection(Of AppLogItemStruct)
    Public Property RecentEvents As ObservableCollection(Of AppLogItemStruct)
      Get
        ' Created lazily, so the getter never returns Nothing.
        If _RecentEvents Is Nothing Then _RecentEvents = New ObservableCollection(Of AppLogItemStruct)
        Return _RecentEvents
      End Get
      Set(value As ObservableCollection(Of AppLogItemStruct))
        ' NewLogEvents locks and appends to whichever collection this returns at the time of the
        ' callback.
        If _RecentEvents Is Nothing OrElse Not _RecentEvents.Equals(value) Then
          _RecentEvents = value

          NotifyPropertyChanged(NameOf(RecentEvents))
        End If
      End Set
    End Property

    Private _OcpStationStatus As OcpStationOutputsStatusEnum
    Public Property OcpStationStatus As OcpStationOutputsStatusEnum
      Get
        Return _OcpStationStatus
      End Get
      Private Set(value As OcpStationOutputsStatusEnum)
        ' Set only from StatusChanged; notifies only when the status really differs.
        If Not _OcpStationStatus.Equals(value) Then
          _OcpStationStatus = value

          NotifyPropertyChanged(NameOf(OcpStationStatus))
        End If
      End Set
    End Property

    ''' <summary>
    ''' Clears the proxy and field first so the next CheckConnectionAsync builds a fresh connection;
    ''' the old one is stopped and disposed on a worker thread with all errors ignored.
    ''' </summary>
    Private Async Sub _Connection_Closed() Handles _Connection.Closed

      HubProxy = Nothing
      Dim conn = _Connection
      _Connection = Nothing

      If conn IsNot Nothing Then
        Task.Run(Sub()
                   Try
                     conn.Stop(TimeSpan.FromSeconds(1))
                   Catch ex As Exception

                   Finally
                     Try
                       conn.Dispose()
                     Catch ex As Exception

                     End Try
                     conn = Nothing
                   End Try
                 End Sub)
      End If

      ' When OnAirControl is Nothing the condition is Nothing, which If treats as False, so no
      ' retry happens. Example: a third close in a row without a successful connect waits three
      ' seconds before trying again.
      If OnAirControl?.IsController Then
        If _RetryDelaySeconds < RETRYDELAY_MAX Then _RetryDelaySeconds += 1
        Await Task.Delay(TimeSpan.FromSeconds(_RetryDelaySeconds))

        Await CheckConnectionAsync()
      End If

    End Sub

    ''' <summary>
    ''' Returns True when a connection object already exists, whatever its state, or when a new one
    ''' started; False when settings are missing, the connection was released, the address is empty
    ''' or disabled, this instance is not the controller, the semaphore times out, or starting
    ''' fails.
    ''' </summary>
    Private Async Function CheckConnectionAsync() As Task(Of Boolean)

      Using New DebugMethod(DebugMode.OCP)

        If _OCPSettings Is Nothing Then Return False

        If Not Await _ConnectingSemaphore.WaitAsync(5000) Then Return False

        Try
          Try
            ' Cleared by ReleaseConnectionAsync, so retries from _Connection_Closed stop building
            ' connections after a release.
            If Not IsConnectionRequested Then Return False

            With _OCPSettings
              ___BRDebug.Append(String.Format("Address: '{0}', enabled:{1}", .EffectiveComputerAddress, .EffectiveEnabled), DebugMode.OCP, DebugIndent.None)
              If .EffectiveComputerAddress = "" OrElse Not .EffectiveEnabled Then Return False

              ' Refuses only when an OnAirControl exists and is not the controller; with no
              ' OnAirControl the connection is still built.
              If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsController Then Return False

              ServiceLocation = SharedFn.GetOcpServiceAddress(.EffectiveComputerAddress, 9180, False)
            End With

            If _Connection Is Nothing Then
              SyncLock _ConnectionLockObject
                ' The query string sends the application's assembly name as AppId along with the
                ' configured authSecret value.
                Dim queryString = New Dictionary(Of String, String)
                queryString("AppId") = My.Application?.Info?.AssemblyName
                queryString("authSecret") = "YOUR_AUTH_SECRET"
                ___BRDebug.Append(String.Format("Creating new HubConnection to '{0}'", ServiceLocation), DebugMode.OCP, DebugIndent.None)
                _Connection = New HubConnection(ServiceLocation, queryString)
                HubProxy = _Connection.CreateHubProxy("OcpStationManager")
                ' Handlers are attached to the proxy before Start, as the SignalR client requires,
                ' so callbacks arriving right after connecting are not lost.
                HubProxy.On(Of String, List(Of AppLogItemStruct))("NewLogEvents", AddressOf NewLogEvents)
                HubProxy.On(Of String, OcpStationOutputsStatusEnum)("StatusChanged", AddressOf StatusChanged)
              End SyncLock

              Try
                Await _Connection.Start()
              Catch ex As Exception
                ReportError(Nothing, "starting the connection", ex, True, False)
                Return False
              End Try
            Else
              Return True
            End If

          Catch ex As Exception
            ReportError(Nothing, "starting the connection", ex, True, False)
            Return False
          End Try
        Finally
          ' Runs on every path, including the early Returns inside the Try, so the permit is
          ' always given back.
          _ConnectingSemaphore.Release()
        End Try

        Return True

      End Using

    End Function

    ''' <summary>
    ''' On Connected it registers for callbacks, interprets the result, sends controller location
    ''' and then pushes all information; any failure or refusal stops the sequence before
    ''' information is sent.
    ''' </summary>
    Private Async Sub _Connection_StateChanged(newState As StateChange) Handles _Connection.StateChanged

      Using debug = New DebugMethod(DebugMode.OCP)

        ___BRDebug.Append(String.Format("OCP6Connection_StateChanged '{0}'", newState.NewState), DebugMode.Connections, DebugIndent.None)

        OcpConnectionStatus = newState.NewState

        Select Case newState.NewState
          Case ConnectionState.Connected
            _RetryDelaySeconds = 0


            Try
              ___BRDebug.Append(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ValueRegisteringForOcpstation1Text, TypeName(Me), _OCPSettings?.StationReference), DebugMode.OCP, DebugIndent.None)

              ' A Nothing result sets the failed-to-register caption and ends the sequence; a
              ' Success result sets the caption from the station's current status.
              Dim registerResult = Await HubProxy.Invoke(Of IOcp6Manager.RegisterForCallbacksResult)("RegisterForOcpStationCallbacks", _OCPSettings?.StationReference)

              If registerResult Is Nothing Then
                ConnectionStatusIssueCaption = MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedToRegisterText
                Exit Sub
              Else
                ' Results other than Success and StationUnavailable fall through to sending the
                ' controller location.
                Select Case registerResult.Result
                  Case IOcp6Manager.RegisterForCallbacksResult.RegisterResultEnum.Success
                    Select Case registerResult.CurrentStatus
                      Case OcpStationOutputsStatusEnum.Disabled, OcpStationOutputsStatusEnum.Ready, OcpStationOutputsStatusEnum.Inactive
                        ConnectionStatusIssueCaption = Nothing
                      Case OcpStationOutputsStatusEnum.NoCallsign
                        If _OCPSettings.ShowOCPWarnings Then
                          ConnectionStatusIssueCaption = registerResult.CurrentStatus.EnumDescription
                        Else
                          ConnectionStatusIssueCaption = Nothing
                        End If
                      Case Else
                        ConnectionStatusIssueCaption = registerResult.CurrentStatus.EnumDescription
                    End Select

                  Case IOcp6Manager.RegisterForCallbacksResult.RegisterResultEnum.StationUnavailable
                    ConnectionStatusIssueCaption = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationNotAvailableText
                    Exit Sub
                End Select
              End If

            Catch ex As Exception

              ReportError(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SendingControllerLocationInformationToMyriadOcpFor0Text, _OCPSettings?.StationReference), ex)
              Exit Sub
            End Try

            Try
              Dim result = Await HubProxy.Invoke(Of BooleanResult)("SetControllerInformation", _OCPSettings?.StationReference, My.Application.LocationInfo)
              ' Exit Sub here skips the final assignment below, so IsConnected keeps the True set
              ' through OcpConnectionStatus.
              If result Is Nothing OrElse Not result.Result Then Exit Sub

            Catch ex As Exception

              ReportError(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SendingControllerLocationInformationToMyriadOcpFor0Text, _OCPSettings?.StationReference), ex)
              Exit Sub

            End Try

            IsConnected = True

            'the connection is ready
            Await SendAllInfoAsync()

          Case Else
            IsConnected = False
        End Select

        ' Reached only when no step exited early; for Connected it repeats True, for every other
        ' state it stays False.
        IsConnected = newState.NewState = ConnectionState.Connected

      End Using

    End Sub

#End Region

    ''' <summary>
    ''' Clears IsConnectionRequested first so that a close caused by stopping does not lead
    ''' CheckConnectionAsync to build a new connection. Stop is called only when the client is not
    ''' already Disconnected and blocks up to two seconds while holding the lock.
    ''' </summary>
    Public Overrides Async Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task

      'normally there would be a dispose here, but this connection is expected to be active forever.
      Using New DebugMethod(DebugMode.OCP, start:=$"Reason: {reason}")

        IsConnectionRequested = False

        Try

          SyncLock _ConnectionLockObject
            Dim tempConn = _Connection

            If tempConn IsNot Nothing AndAlso tempConn.State <> ConnectionState.Disconnected Then
              tempConn.[Stop](TimeSpan.FromSeconds(2))
            End If

          End SyncLock

          ' Nothing else here awaits, so this keeps the method asynchronous; any error from
          ' stopping is swallowed.
          Await Task.CompletedTask

        Catch ex As Exception

        End Try

      End Using

    End Function


    ''' <summary>
    ''' Sends user, show information and current log items in one SetAllInformation call. It is
    ''' skipped without error when there is no station reference, no connection, updates are
    ''' disabled or there is no current info; any non-Nothing reply counts as success and there is
    ''' no retry.
    ''' </summary>
    Public Overrides Async Function SendAllInfoAsync() As Task
      Dim stationReference = _OCPSettings?.StationReference
      If String.IsNullOrWhiteSpace(stationReference) Then Exit Function

      Using New DebugMethod(DebugMode.OCP)

        Try
          If Not Await CheckConnectionAsync() Then Exit Function

          Try
            If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then Exit Function

            Dim info = GetStationCurrentInfo(StationId)
            If info Is Nothing Then Exit Function

            Try
              Dim logItems = info?.GetCurrentOcpLogItems(True)
              Dim result = Await HubProxy.Invoke(Of BooleanResult)("SetAllInformation", stationReference, CurrentUser, info?.ShowInformation, logItems)
              If result IsNot Nothing Then Exit Try ' success!

            Catch ex As Exception

              ReportError($"Sending current hour information to Myriad OCP for '{stationReference}'", ex)

            End Try

          Catch ex As Exception
            ReportError($"Sending now playing information to Myriad OCP for '{stationReference}'", ex)

          End Try

        Catch ex As Exception
          ReportError($"checking the connection to Myriad OCP for '{stationReference}'", ex)

        End Try

      End Using

    End Function

    ''' <summary>
    ''' Async Sub, so every exception must be caught here. Any non-Nothing reply to SetCurrentUser
    ''' is followed by sending the current show information.
    ''' </summary>
    Protected Overrides Async Sub DoCurrentUserChangedWorkAsync()
      Dim stationReference = _OCPSettings?.StationReference
      If String.IsNullOrWhiteSpace(stationReference) Then Exit Sub

      Using New DebugMethod(DebugMode.OCP)

        Try
          If Not Await CheckConnectionAsync() Then Exit Sub

          Try
            Dim result = Await HubProxy.Invoke(Of BooleanResult)("SetCurrentUser", stationReference, CurrentUser)
            If result IsNot Nothing Then
              Await SendCurrentShowInfoAsync()

            End If
          Catch ex As Exception

            ReportError($"Sending current user information to Myriad OCP for '{stationReference}'", ex)

          End Try

        Catch ex As Exception
          ReportError($"checking the connection to Myriad OCP for '{stationReference}'", ex)

        End Try

      End Using

    End Sub

    ''' <summary>
    ''' Returns the server's Boolean answer; False for a missing reference, no connection, no
    ''' current info, disabled updates, a Nothing reply or an error.
    ''' </summary>
    Public Overrides Async Function SendCurrentShowInfoAsync() As Task(Of Boolean)

      Dim stationReference = _OCPSettings?.StationReference
      If String.IsNullOrWhiteSpace(stationReference) Then Return False

      Using New DebugMethod(DebugMode.OCP)
        Try
          If Not Await CheckConnectionAsync() Then Return False

          Dim info = GetStationCurrentInfo(StationId)
          If info Is Nothing Then Return False

          If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then Return False

          Try
            Dim result = Await HubProxy.Invoke(Of Common6.BooleanResult)("SetCurrentShowInformation", stationReference, info.ShowInformation)
            If result IsNot Nothing Then Return result.Result

          Catch ex As Exception
            ReportError($"Sending current hour information to Myriad OCP for '{stationReference}'", ex)

            Return False

          End Try

          Return False

        Catch ex As Exception
          ReportError($"checking the connection to Myriad OCP for '{stationReference}'", ex)

          Return False

        End Try

      End Using

    End Function

    ''' <summary>
    ''' Sends the current log items; send errors go through the same ReportError overload that
    ''' CheckConnectionAsync uses.
    ''' </summary>
    Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task
      Dim stationReference = _OCPSettings?.StationReference
      If String.IsNullOrWhiteSpace(stationReference) Then Exit Function

      Using New DebugMethod(DebugMode.OCP)
        Try
          If Not Await CheckConnectionAsync() Then Exit Function

          Dim info = GetStationCurrentInfo(StationId)
          If info Is Nothing Then Exit Function

          If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then Exit Function

          Try
            Dim logItems = info?.GetCurrentOcpLogItems(True)
            Dim result = Await HubProxy.Invoke(Of BooleanResult)("SetNowPlaying", stationReference, logItems)
            If result IsNot Nothing Then Exit Try

          Catch ex As Exception
            ReportError(Nothing, $"Sending now playing information to Myriad OCP for '{stationReference}'", ex, True, False)

          End Try

        Catch ex As Exception
          ReportError($"checking the connection to Myriad OCP for '{stationReference}'", ex)

        End Try

      End Using

    End Function

    Public Overrides Async Function SendSocialMessageAsync(destinations As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)
      Dim stationReference = _OCPSettings?.StationReference
      If String.IsNullOrWhiteSpace(stationReference) Then Return False

      Using New DebugMethod(DebugMode.OCP)
        Try
          If Not Await CheckConnectionAsync() Then Return False

          ' The tracked event records the destinations, the source and whether the message matches
          ' the tag pattern, but not the message text, and it is tracked before sending, so failed
          ' sends are counted too.
          Dim props = New Dictionary(Of String, String)
          props("destinations") = destinations
          props("source") = source.ToString
          props("containsFileTag") = Regex.IsMatch(message, "(<)*?(>)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
          _Watcher.TrackEvent("SendSocialMessage", props, Nothing)

          Try
            ' Returns the server's Boolean answer; a Nothing reply or an exception gives False.
            Dim result = Await HubProxy.Invoke(Of BooleanResult)("SendSocialMessage", stationReference, destinations, message, source)
            If result IsNot Nothing Then Return result.Result

          Catch ex As Exception
            ReportError($"Sending a Social Message to Myriad OCP '{stationReference}'", ex)
            Return False

          End Try

          Return False

        Catch ex As Exception
          ReportError($"checking the connection to Myriad OCP '{stationReference}'", ex)
          Return False

        End Try

      End Using

    End Function

  End Class

End Namespace

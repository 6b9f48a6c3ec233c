' Connects a Myriad station to a BR encoder service through a ServiceConnectionProxy and pushes
' the current song's title and artist to the encoder picked by its external reference.
' RequestConnection creates or reuses the proxy and runs its connect command. The proxy's status
' events then set IsConnected, clear the selected encoder when the link drops, and call
' SendAllInfoAsync once connected. When the proxy reports its encoder list, the matching encoder
' is stored, or a not-found caption is recorded. SendCurrentAndNextLogItemsAsync sends the
' now-playing text by that same reference.
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections

Public Class BREncoder1ServiceConnection
    Inherits MyriadConnectionBase

    Private _ConnectionType As ConnectionTypeEnum = ConnectionTypeEnum.BREncoder1Service
    Public Overrides ReadOnly Property ConnectionType As ConnectionTypeEnum
        Get
            Return _ConnectionType
        End Get
    End Property

    Private _IsBasicConnection As Boolean = False
    Public Overrides ReadOnly Property IsBasicConnection As Boolean
        Get
            Return _IsBasicConnection
        End Get
    End Property

    Public Overrides ReadOnly Property ServerInformation As String
        Get
            Return "BR Encoder"
        End Get
    End Property

    Public Overrides ReadOnly Property StatusCaption As String
        Get
            ' The issue caption replaces the enum description only in the ErrorWithIssue state; in
            ' any other state a caption left over from an event handler is not shown.
            If Me.ConnectionStatus = IMyriadConnection.StatusEnum.ErrorWithIssue Then
                Return ConnectionStatusIssueCaption
            Else
                Return ConnectionStatus.EnumDescription
            End If
        End Get
    End Property

    Public ReadOnly Property EncoderSettings As EncoderSettings
        Get
            ' TryCast gives Nothing rather than throwing when the settings are of another type;
            ' SendCurrentAndNextLogItemsAsync checks the type before it reads this property.
            Return TryCast(_Settings, EncoderSettings)
        End Get
    End Property


    Public Overrides Function RequestConnection(silentMode As Boolean) As Boolean
        With Settings
            ' An empty address returns False before any proxy is made, so an unconfigured
            ' connection never creates one.
            If .EffectiveComputerAddress = "" Then Return False
            If Not .EffectiveEnabled Then Return False 'If we aren't enabled, don't worry
            Dim serverLocation = Settings.EffectiveComputerAddress
            ' The proxy is made once and then reused; the next line reassigns the location on
            ' every call, so a changed address still reaches an existing proxy.
            If ServiceConnectionProxy Is Nothing Then ServiceConnectionProxy = New ServiceConnectionProxy(serverLocation, False)

            ServiceConnectionProxy.ServiceLocation = serverLocation
            ' The flag is set before the connect attempt, and True is returned even when
            ' CanExecute is false, so the result means "requested", not "connected".
            IsConnectionRequested = True
            If ServiceConnectionProxy.ConnectCommand.CanExecute() Then ServiceConnectionProxy.ConnectCommand.Execute()
        End With
        Return True
    End Function

    Sub New(stationId As Integer)
        MyBase.New(stationId)
    End Sub

    ''' <summary>
    ''' WithEvents ties both Handles clauses below to whichever proxy is stored, so replacing it
    ''' moves the subscriptions to the new instance.
    ''' </summary>
    Private WithEvents _ServiceConnectionProxy As ServiceConnectionProxy
    Public Property ServiceConnectionProxy As ServiceConnectionProxy
        Get
            Return _ServiceConnectionProxy
        End Get
        Set(value As ServiceConnectionProxy)
            ' The equality test stops a repeat assignment of the same proxy from raising
            ' PropertyChanged; while the field is Nothing, any assignment notifies.
            If _ServiceConnectionProxy Is Nothing OrElse Not _ServiceConnectionProxy.Equals(value) Then
                _ServiceConnectionProxy = value
                NotifyPropertyChanged()
            End If

        End Set
    End Property


    Private Sub _ServiceConnection_EncodersInformationUpdated(
        sender As ServiceConnectionProxy,
        e As EventArgs) _
        Handles _ServiceConnectionProxy.EncodersInformationUpdated
        ' The match ignores case under the invariant culture, so a setting of "abc1" selects an
        ' encoder reporting "ABC1"; if several encoders share a reference, the first one wins.
        Me.SelectedEncoderConnectionProxy = sender.AllEncodersInfo.FirstOrDefault(
            Function(enc) String.Equals(enc.EncoderInfo.ExternalReference, EncoderSettings.ExternalReference,
                                        StringComparison.InvariantCultureIgnoreCase))
        If SelectedEncoderConnectionProxy Is Nothing Then
            ConnectionStatusIssueCaption = My.Resources.GeneralResources.EncoderNotFoundText
        Else
            ConnectionStatusIssueCaption = Nothing
        End If

    End Sub

    Private _SelectedEncoderConnectionProxy As EncoderConnectionProxy
    Public Property SelectedEncoderConnectionProxy As EncoderConnectionProxy
        Get
            Return _SelectedEncoderConnectionProxy
        End Get
        Set(value As EncoderConnectionProxy)
            ' The same rule applies here. The change event carries the new value, which is Nothing
            ' when the status handler clears the selection.
            If _SelectedEncoderConnectionProxy Is Nothing OrElse
               Not (_SelectedEncoderConnectionProxy.Equals(value)) Then
                _SelectedEncoderConnectionProxy = value
                NotifyPropertyChanged()
                RaiseEvent SelectedEncoderConnectionProxyChanged(Me, _SelectedEncoderConnectionProxy)
            End If
        End Set
    End Property

    Public Event SelectedEncoderConnectionProxyChanged As Action(Of BREncoder1ServiceConnection, EncoderConnectionProxy)

    Public Overrides Async Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task
        ' The flag is cleared first, so the request is withdrawn even when there is no proxy or
        ' the disconnect command cannot run.
        IsConnectionRequested = False
        If ServiceConnectionProxy IsNot Nothing AndAlso ServiceConnectionProxy.DisconnectCommand.CanExecute() Then
            ServiceConnectionProxy.DisconnectCommand.Execute()
            Await Task.CompletedTask
        End If
    End Function

    Public Overrides Async Function SendCurrentShowInfoAsync() As Task(Of Boolean)
        ' Nothing is sent here; the result only reports whether the connection is up.
        If Not IsConnected Then Return False
        Await Task.CompletedTask
        Return True
    End Function

    Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task
        Using ___BRDebug.EnterMethod
            If Not IsConnected Then
                ___BRDebug.ExitMethod("Not connected")
                Exit Function
            End If
            If Not TypeOf (Settings) Is EncoderSettings Then
                ___BRDebug.ExitMethod("Invalid Settings object")
                Exit Function
            End If
            If Not EncoderSettings.SendNowPlayingInformation Then
                ___BRDebug.ExitMethod("Send now playing turned off, no work to do")
                Exit Function
            End If
            Dim stationInfo = GetStationCurrentInfo(StationId)
            If stationInfo Is Nothing Then
                ___BRDebug.ExitMethod("Couldn't find stationInfo")
                Exit Function
            End If
            ' A missing on-air control does not block sending; only an existing one with updates
            ' disabled does.
            If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then
                ___BRDebug.ExitMethod("EnableSendingInformationUpdates is false")
                Exit Function
            End If
            'Find the current programme item to send
            Dim title As String = ""
            Dim artist As String = ""
            ' Only the first current item counts. If it is not a song, title stays empty and
            ' artist empty, so empty text is sent; artist can also become Nothing through the
            ' null-conditional chain.
            Dim ocp = stationInfo.GetCurrentOcpLogItems(True)
            Dim currentLogItem = ocp?.FirstOrDefault()
            If currentLogItem IsNot Nothing AndAlso currentLogItem.EffectiveItemType = MyriadItemTypes.Song Then
                title = currentLogItem?.ItemTitle
                artist = currentLogItem?.Artists?.FirstOrDefault()?.ArtistName
            End If

            Try
                ' Every angle-bracket tag is removed, then the text is trimmed, e.g. "Song
                ' <b>Live</b> " becomes "Song Live". The > "" test skips both empty and Nothing.
                If title > "" Then title = Regex.Replace(title, "\<[^<>]*\>", "").Trim
                If artist > "" Then artist = Regex.Replace(artist, "\<[^<>]*\>", "").Trim
            Catch ex As Exception
                'no worries
            End Try

            Dim response As Boolean = False
            Try
                ' A failure is reported to debug and response stays False; the result is only
                ' logged, never returned to the caller.
                response = Await _ServiceConnectionProxy _
                                         .SetNowPlayingByExternalReferenceAsync(EncoderSettings.ExternalReference,
                                                                                title, artist, True)
            Catch ex As Exception
                ___BRDebug.ReportError(
                            $"sending now playing '{title}' to {ConnectionType}", ex, True, False)
            End Try
            ___BRDebug.ExitMethod($"Result: {response.ToString}")
        End Using
    End Function

    Public Overrides Async Function SendSocialMessageAsync(reference As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)
        ' This sends no message; it reports True whenever connected.
        If Not IsConnected Then Return False
        Await Task.CompletedTask
        Return True
    End Function

    Private Async Sub ServiceConnection_ConnectionStatusChanged(
        sender As ServiceConnectionProxy,
        status As Microsoft.AspNet.SignalR.Client.ConnectionState) _
        Handles _ServiceConnectionProxy.ConnectionStatusChanged
        Select Case status
            ' Reconnecting is handled like Disconnected, so the station counts as offline and
            ' loses its encoder selection until Connected arrives again.
            Case Microsoft.AspNet.SignalR.Client.ConnectionState.Disconnected,
                 Microsoft.AspNet.SignalR.Client.ConnectionState.Reconnecting
                ConnectionStatusIssueCaption = Nothing
                IsConnected = False
                SelectedEncoderConnectionProxy = Nothing
            Case Microsoft.AspNet.SignalR.Client.ConnectionState.Connected
                IsConnected = True
                IsConnected = True
                ' Sending starts as soon as the link is up; the encoder selection arrives
                ' separately through EncodersInformationUpdated.
                Await SendAllInfoAsync()
            Case Microsoft.AspNet.SignalR.Client.ConnectionState.Connecting
                ConnectionStatusIssueCaption = Nothing
                IsConnected = False
                SelectedEncoderConnectionProxy = Nothing
            Case Else
                'no worries
        End Select
    End Sub

End Class

' A WPF tile that shows and controls one encoder of a station. It picks a
' BREncoder1ServiceConnection from the application's active stations by station id and encoder
' number. It exposes that connection's service proxy and selected encoder proxy as bindable
' properties, and keeps them current through the connection's events. LockToStationId can pin the
' station so that whatever StationId the UI sets is overridden. A StationId change reconnects only
' after StartTile, while RestartTile reconnects at any time; layout settings round-trip through
' SetXml and GetXml, and a command starts or stops the encoder and logs a directory event.
Imports System.ComponentModel
Imports System.Windows
Imports System.Xml
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayout6.Connections
Imports Prism.Commands

Partial Public Class EncoderView
    Implements INotifyPropertyChanged, IViewTile, IViewTileStation

#Region "Properties"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass the property name as a string literal, so it must match the property exactly or
    ''' bindings will not refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _CurrentUser As MyriadUser

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(Value As MyriadUser)
            ' When the stored user is Nothing the setter always assigns and notifies, even if
            ' Value is also Nothing; otherwise the user's Equals decides.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(Value) Then
                _CurrentUser = Value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Nothing in this class writes the field, so HasRibbon stays False.
    ''' </summary>
    Private _HasRibbon As Boolean = False

#Disable Warning BC42105
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
#Enable Warning BC42105
        Get
            Return _HasRibbon
        End Get
    End Property

    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

#Disable Warning BC42105
    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
#Enable Warning BC42105
        Get
            Return _TileTitle
        End Get
    End Property
    Private _TileTitle As String = "GaldeLio Encoder"
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

#Disable Warning BC42105
    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
#Enable Warning BC42105
        Get
            Return _MetricsWatcher
        End Get
    End Property
    ''' <summary>
    ''' Built with this tile as its argument; ToggleEncoderRunning reports start and stop through
    ''' it.
    ''' </summary>
    Private _MetricsWatcher As ViewWatcher = New ViewWatcher(Me)

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut

    End Sub

    ''' <summary>
    ''' -1 means unlocked; any value of 0 or more pins StationId to that value.
    ''' </summary>
    Private _LockToStationId As Integer = -1
    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(Value As Integer)
            ' Assigning the lock routes through the StationId setter, which forces the same value
            ' and may reconnect. For example, locking to 3 while StationId is 5 sets _StationId to
            ' 3 and runs DoStartup if the tile is started.
            If Not _LockToStationId.Equals(Value) Then
                _LockToStationId = Value
                If _LockToStationId >= 0 Then
                    ' Put this in case we were unlocked - need to reset the stationid otherwise we lose it
                    StationId = _LockToStationId
                End If
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property

    Private _StationId As Integer = -1
    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            ' While locked, the getter reports the lock. The setter keeps _StationId equal to it,
            ' so unlocking later still leaves the same station selected.
            If _LockToStationId < 0 Then
                Return _StationId
            Else
                Return _LockToStationId
            End If
        End Get
        Set(Value As Integer)
            If _LockToStationId >= 0 Then
                ' A station is locked in, so use that StationId no matter what the UI wants
                Value = _LockToStationId
            End If
            ' The change check runs after the lock override, so a UI attempt to move off a locked
            ' station ends up comparing equal and does nothing.
            If Not _StationId.Equals(Value) Then
                _StationId = Value
                If _StationId < 0 Then
                    ' Clearing the connection also clears both proxies through the
                    ' BrEncoderServiceConnection setter.
                    BrEncoderServiceConnection = Nothing
                ElseIf _IsStarted Then
                    ' This runs whenever the station changes once StartTile has been called.
                    DoStartup()
                End If
                NotifyPropertyChanged("StationId") 'Must go after Startup as it could set this again
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored and notified here; nothing in this class reads it.
    ''' </summary>
    Private _AttributesStationId As Integer
    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
        Set(Value As Integer)
            If Not _AttributesStationId.Equals(Value) Then
                _AttributesStationId = Value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set by StartTile and cleared by StopTile; it gates whether a StationId change reconnects.
    ''' </summary>
    Private _IsStarted As Boolean = False

    ''' <summary>
    ''' Matched against EncoderSettings.ConnectionNumber in DoStartup. Changing it does not
    ''' reconnect by itself, only when DoStartup next runs.
    ''' </summary>
    Private _EncoderNumber As Integer = 1
    <ViewTileLayoutSetting>
    Public Property EncoderNumber As Integer
        Get
            Return _EncoderNumber
        End Get
        Set(Value As Integer)
            If Not _EncoderNumber.Equals(Value) Then
                _EncoderNumber = Value
                NotifyPropertyChanged("EncoderNumber")
            End If
        End Set
    End Property

    Private _BackgroundColor As System.Windows.Media.Color = Telerik.Windows.Controls.Office2019Palette.Palette.AlternativeBackgroundColor
    <ViewTileLayoutSetting>
    Public Property BackgroundColor As System.Windows.Media.Color
        Get
            Return _BackgroundColor
        End Get
        Set(Value As System.Windows.Media.Color)
            If Not _BackgroundColor.Equals(Value) Then
                _BackgroundColor = Value
                NotifyPropertyChanged("BackgroundColor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read from the application resources when the tile is constructed. SetXml falls back to a
    ''' different default (MainForegroundColor), so a saved layout without textColor can come out a
    ''' different colour from a fresh tile.
    ''' </summary>
    Private _TextColor As System.Windows.Media.Color = Application.Current.FindResource("TabStripTextColor")
    <ViewTileLayoutSetting>
    Public Property TextColor As System.Windows.Media.Color
        Get
            Return _TextColor
        End Get
        Set(Value As System.Windows.Media.Color)
            If Not _TextColor.Equals(Value) Then
                _TextColor = Value
                NotifyPropertyChanged("TextColor")
            End If
        End Set
    End Property

    Private _ShowGradientOverlay As Boolean = False
    <ViewTileLayoutSetting>
    Public Property ShowGradientOverlay As Boolean
        Get
            Return _ShowGradientOverlay
        End Get
        Set(Value As Boolean)
            If Not _ShowGradientOverlay.Equals(Value) Then
                _ShowGradientOverlay = Value
                NotifyPropertyChanged("ShowGradientOverlay")
            End If
        End Set
    End Property

    Private _ShowStartStopButton As Boolean = True
    <ViewTileLayoutSetting>
    Public Property ShowStartStopButton As Boolean
        Get
            Return _ShowStartStopButton
        End Get
        Set(Value As Boolean)
            If Not _ShowStartStopButton.Equals(Value) Then
                _ShowStartStopButton = Value
                NotifyPropertyChanged("ShowStartStopButton")
            End If
        End Set
    End Property

    ''' <summary>
    ''' As a WithEvents field, each assignment detaches the Handles methods below from the old
    ''' connection and attaches them to the new one.
    ''' </summary>
    WithEvents _BrEncoderServiceConnection As BREncoder1ServiceConnection
    Public Property BrEncoderServiceConnection As BREncoder1ServiceConnection
        Get
            Return _BrEncoderServiceConnection
        End Get
        Set(value As BREncoder1ServiceConnection)
            ' Both proxies are refreshed from the new connection. A Nothing connection sets both
            ' proxies to Nothing through the null-conditional access.
            If _BrEncoderServiceConnection Is Nothing OrElse Not _BrEncoderServiceConnection.Equals(value) Then
                _BrEncoderServiceConnection = value
                EncoderServiceConnectionProxy = _BrEncoderServiceConnection?.ServiceConnectionProxy
                EncoderConnectionProxy = _BrEncoderServiceConnection?.SelectedEncoderConnectionProxy
                NotifyPropertyChanged("BrEncoderServiceConnection")
            End If
        End Set
    End Property

    Private Sub _BrEncoderServiceConnection_IsConnectionRequestedChangedEvent(sender As MyriadConnectionBase) Handles _BrEncoderServiceConnection.IsConnectionRequestedChangedEvent
        ' The proxies are filled in only while EncoderServiceConnectionProxy is still missing, so
        ' a proxy that is already set is never replaced here.
        If _BrEncoderServiceConnection.ServiceConnectionProxy IsNot Nothing AndAlso EncoderServiceConnectionProxy Is Nothing Then
            EncoderServiceConnectionProxy = _BrEncoderServiceConnection.ServiceConnectionProxy
            EncoderConnectionProxy = _BrEncoderServiceConnection?.SelectedEncoderConnectionProxy
        End If
    End Sub

    Private Sub _BrEncoderServiceConnection_ConnectionStatusChangedEvent(sender As MyriadConnectionBase, newStatus As IMyriadConnection.StatusEnum) Handles _BrEncoderServiceConnection.ConnectionStatusChangedEvent
        ' Only the encoder proxy is dropped on disconnect; the service proxy is kept, so the tile
        ' can still show service state.
        If newStatus = IMyriadConnection.StatusEnum.Disconnected Then
            EncoderConnectionProxy = Nothing
        End If
    End Sub

    Private WithEvents _EncoderServiceConnectionProxy As ServiceConnectionProxy
    Public Property EncoderServiceConnectionProxy As ServiceConnectionProxy
        Get
            Return _EncoderServiceConnectionProxy
        End Get
        Set(value As ServiceConnectionProxy)
            If _EncoderServiceConnectionProxy Is Nothing OrElse Not _EncoderServiceConnectionProxy.Equals(value) Then
                _EncoderServiceConnectionProxy = value
                NotifyPropertyChanged("EncoderServiceConnectionProxy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeps the tile on whichever encoder the connection currently has selected.
    ''' </summary>
    Private Sub _BrEncoderServiceConnection_SelectedEncoderConnectionProxyChanged(sender As BREncoder1ServiceConnection, newProxy As EncoderConnectionProxy) Handles _BrEncoderServiceConnection.SelectedEncoderConnectionProxyChanged
        EncoderConnectionProxy = newProxy
    End Sub

    Private WithEvents _EncoderConnectionProxy As EncoderConnectionProxy
    Public Property EncoderConnectionProxy As EncoderConnectionProxy
        Get
            Return _EncoderConnectionProxy
        End Get
        Set(value As EncoderConnectionProxy)
            If _EncoderConnectionProxy Is Nothing OrElse Not _EncoderConnectionProxy.Equals(value) Then
                _EncoderConnectionProxy = value
                NotifyPropertyChanged("EncoderConnectionProxy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The command has no CanExecute delegate, so it can always be invoked; all checks happen
    ''' inside ToggleEncoderRunning.
    ''' </summary>
    Private _ToggleEncoderRunningCommand As DelegateCommand(Of GaldeLio.MyriadPlayout6.Connections.EncoderConnectionProxy) = New DelegateCommand(Of GaldeLio.MyriadPlayout6.Connections.EncoderConnectionProxy)(AddressOf ToggleEncoderRunning)

    Public ReadOnly Property ToggleEncoderRunningCommand As DelegateCommand(Of Connections.EncoderConnectionProxy)
        Get
            Return _ToggleEncoderRunningCommand
        End Get
    End Property

    Private Sub ToggleEncoderRunning(item As Connections.EncoderConnectionProxy)
        ' The method returns silently unless the item and its service proxy exist, encoder control
        ' is allowed in the settings and the service proxy is connected.
        If item?.ServiceConnectionProxy IsNot Nothing Then
            With item
                If BrEncoderServiceConnection.EncoderSettings.AllowEncoderControl AndAlso
                    .ServiceConnectionProxy.IsConnected Then
                    Dim asi As ActiveStationInfo = Nothing
                    ' If the station is not active, asi stays Nothing and the logged event carries
                    ' a Nothing station name.
                    My.Application.ActiveStations.TryGetValue(StationId, asi)
                    With item
                        ' The current streaming state picks the direction. Stopping asks for
                        ' confirmation with No as the default answer, while starting runs without
                        ' asking.
                        If .EncoderInfo.IsStreaming Then
                            If MessageBox.Show(My.Resources.PlayoutStringResources.AreYouSureYouWantToStopEncoderQuestionText,
                                               GetApplicationTitle,
                                               MessageBoxButton.YesNo,
                                               MessageBoxImage.Question,
                                               MessageBoxResult.No) = MessageBoxResult.No Then Return
                            MetricsWatcher.TrackEvent("StopEncoder")
                            .StopEncoderCommand.Execute()
                            ' The directory call is not awaited. Stop and start log the same first
                            ' code, with second values 2 and 1 respectively.
                            My.Application.AddEventToDirectoryAsync(New EventItem(2007, 2,
                                                                  asi?.StationInfo?.StationName, "", DirectoryEventStatusEnum.Successful))
                        Else
                            MetricsWatcher.TrackEvent("StartEncoder")
                            .StartEncoderCommand.Execute()
                            My.Application.AddEventToDirectoryAsync(New EventItem(2007, 1,
                                                                  asi?.StationInfo?.StationName, "", DirectoryEventStatusEnum.Successful))
                        End If
                    End With
                End If
            End With
        End If
    End Sub

#End Region

#Region "Startup and Shutdown"
    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' With a negative StationId, asi stays Nothing, so the first branch also yields Nothing. An
    ''' active station gives its first encoder whose ConnectionNumber equals EncoderNumber: with
    ''' encoders numbered 1 and 2 and EncoderNumber 2, the second is chosen, and if none match the
    ''' result is Nothing. An unknown station gives Nothing.
    ''' </summary>
    Private Sub DoStartup()
        Dim asi As ActiveStationInfo = Nothing
        If StationId < 0 OrElse My.Application.ActiveStations.TryGetValue(StationId, asi) Then
            BrEncoderServiceConnection = asi?.Encoders?.
                            FirstOrDefault(Function(c) EncoderNumber.Equals(c.EncoderSettings.ConnectionNumber))

        Else
            BrEncoderServiceConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs DoStartup without checking _IsStarted, so it reconnects even on a tile that was never
    ''' started.
    ''' </summary>
    Public Sub RestartTile() Implements IViewTile.RestartTile
        DoStartup()
    End Sub

    ''' <summary>
    ''' Calling it again while started does nothing; only StopTile re-arms it.
    ''' </summary>
    Public Sub StartTile() Implements IViewTile.StartTile
        If Not _IsStarted Then
            _IsStarted = True
            DoStartup()
        End If
    End Sub

    ''' <summary>
    ''' The unloading argument is not used. After stopping, StationId changes no longer reconnect
    ''' until StartTile is called again.
    ''' </summary>
    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        If _IsStarted Then
            _IsStarted = False
            BrEncoderServiceConnection = Nothing
            EncoderConnectionProxy = Nothing
        End If
    End Sub

#End Region

#Region "Loading and Saving Xml Settings"
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        ' A missing settings element stops the tile and reports failure, leaving the current
        ' property values as they are.
        If x Is Nothing Then
            StopTile(False)
            Return False
        End If
        ' The lock is applied first. A lock of 0 or more sets StationId, which connects
        ' straight away only if the tile is already started.
        LockToStationId = XmlFn.ReadSettingFromXml(Of Integer)(x, "lockToStationId", -1)
        ' The remaining defaults match the field initialisers, except textColor.
        EncoderNumber = XmlFn.ReadSettingFromXml(Of Integer)(x, "encoderNumber", 1)
        ShowStartStopButton = XmlFn.ReadSettingFromXml(Of Boolean)(x, "showStartStopButton", True)
        BackgroundColor = XmlFn.ReadSettingFromXml(Of System.Windows.Media.Color)(x, "backgroundColor", Telerik.Windows.Controls.Office2019Palette.Palette.AlternativeBackgroundColor)
        TextColor = XmlFn.ReadSettingFromXml(Of System.Windows.Media.Color)(x, "textColor", Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor)
        ShowGradientOverlay = XmlFn.ReadSettingFromXml(Of Boolean)(x, "showGradientOverlay", False)

        ' Do not call startup here as it's not started - XAML will call that when activated
        Return True
    End Function

    ''' <summary>
    ''' Writes the same six keys that SetXml reads. AttributesStationId and an unlocked StationId
    ''' are not saved, so after a reload an unlocked tile starts with no station.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim x As XElement = New XElement(XName.Get("encoderViewSettings", ""))
        x.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))
        x.Add(XmlFn.ToXElement(EncoderNumber, "encoderNumber"))
        x.Add(XmlFn.ToXElement(ShowStartStopButton, "showStartStopButton"))
        x.Add(XmlFn.ToXElement(BackgroundColor, "backgroundColor"))
        x.Add(XmlFn.ToXElement(TextColor, "textColor"))
        x.Add(XmlFn.ToXElement(ShowGradientOverlay, "showGradientOverlay"))
        Return x
    End Function

#End Region


End Class

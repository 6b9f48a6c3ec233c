' Implements a WPF tile that shows text, an image and colours picked by whether one hardware line
' is on or off, and keeps its settings and display state in a SmartDisplayViewModel. The host
' layout supplies the database, station ids and hardware manager through the tile interfaces, and
' most of these properties forward straight to the view model. StartTile starts the view model,
' reads the line state once, applies the matching on or off values, and then starts auto update if
' it is enabled. After that, each LineEvent for the configured line applies the values again.
' GetXml and SetXml save and restore the settings through the view model.
Imports System.ComponentModel.DataAnnotations
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.UI

''' <summary>
''' Interaction logic for SmartDisplayView.xaml
''' </summary>
Partial Public Class SmartDisplayView
    Implements ComponentModel.INotifyPropertyChanged
    Implements IViewTile
    Implements IViewTileHardware
    Implements IViewTileDatabase
    Implements IViewTileStation


    ' Used to notify Prism that some aspect of this Tile has changed
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    ' NotifyPropertyChanged will raise the PropertyChanged event passing the source property that is being updated.
    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTile.MetricsWatcher
    Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon

    ''' <summary>
    ''' If true, the ribbon is currently minimised (ie you can see the ribbon buttons).
    ''' If false, then the ribbon is maximised (ie you see the ribbon headings, but not the buttons)
    ''' </summary>
    Public Property IsRibbonMinimised() As Boolean Implements IViewTile.IsRibbonMinimised

    Public Overridable ReadOnly Property TileTitle As String = "SmartDisplay" Implements IViewTile.TileTitle

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut

    End Sub

    ''' <summary>
    ''' Will get or set the current MyriadDatabase for this tile.
    ''' Setting the MyriadDatabase is a request from the parent Layout to attach to the Database.
    ''' Attaching to the Database comes with the extra responsibility of registering and deregistering with the database for notifications, when appropriate.
    ''' The MyriadDatabase should only be set to the output of an attach request to the MyriadDatabaseManager.
    ''' </summary>
    ''' <returns></returns>
    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            ' The null-conditional makes the getter return Nothing when there is no view model.
            Return _ViewModel?.MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            _ViewModel.MyriadDatabase = value
            NotifyPropertyChanged("MyriadDatabase")
        End Set
    End Property

    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

    ''' <summary>
    ''' Will get or set the currently associated Hardware Manager instance for this tile.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' The _HardwareManger should only be set to an instance that is registered with the MyriadSystemManager
    ''' </remarks>
    Private WithEvents _HardwareManager As GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManager
    Public Property HardwareManager As GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManager Implements IViewTileHardware.HardwareManager
        Get
            Return _HardwareManager
        End Get
        Set(Value As GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManager)
            ' The value is assigned and the change raised only when it differs from the current
            ' manager, or when no manager is held yet. Because the field is WithEvents, assigning
            ' it moves the LineEvent handler below onto the new manager.
            If _HardwareManager Is Nothing OrElse Not _HardwareManager.Equals(Value) Then
                _HardwareManager = Value
                NotifyPropertyChanged("HardwareManager")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies _ViewModel to a local so that all the checks and the update use the same reference.
    ''' </summary>
    Private Sub _HardwareManager_LineEvent(sender As GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManager, lineAssignment As GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManagerBase.LineAssignment, e As GaldeLio.HardCoreClient6.HardwareEvent) Handles _HardwareManager.LineEvent
        Dim _vm = _ViewModel
        If _vm IsNot Nothing Then
            ' A missing or empty address means no line is configured, so every hardware event is
            ' ignored.
            If _vm.HardwareLineAddress IsNot Nothing AndAlso Not _vm.HardwareLineAddress.IsEmpty Then
                If lineAssignment.Address.DeviceConnectionIndex = _vm.HardwareLineAddress.DeviceConnectionIndex AndAlso lineAssignment.Address.LineIndex = _vm.HardwareLineAddress.LineIndex Then
                    ' This call is not awaited, so the event handler returns before any text fetch
                    ' completes.
                    UpdateDisplayFromHardwareStateAsync(e.IsOn)
                End If
            End If
        End If
    End Sub

    ' Implement IViewTileStation
    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            ' These station properties pass straight through to the view model and keep no state
            ' of their own.
            Return _ViewModel.LockToStationId
        End Get
        Set(Value As Integer)
            _ViewModel.LockToStationId = Value
            NotifyPropertyChanged("LockToStationId")
        End Set
    End Property

    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            Return _ViewModel.StationId
        End Get
        Set(Value As Integer)
            _ViewModel.StationId = Value
            NotifyPropertyChanged("StationId")
        End Set
    End Property

    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return _ViewModel.AttributesStationId
        End Get
        Set(Value As Integer)
            _ViewModel.AttributesStationId = Value
            NotifyPropertyChanged("AttributesStationId")
        End Set
    End Property

    Public Sub StartTile() Implements IViewTile.StartTile
        ' The view model is started before the line state is read, so the update works on an
        ' initialised view model.
        ViewModel?.StartUp()

        ' This call is not awaited. StartTile returns before the line state is known, and auto
        ' update starts only after the read finishes.
        GetLineStateAndUpdateDisplayAsync()
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        StartTile()
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        ' Auto update is stopped first, so no refresh runs while the view model shuts down.
        ViewModel?.StopAutoUpdate()
        ViewModel?.Shutdown()
    End Sub

    Public Function SetXml(ByVal x As XElement, ByVal layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        Return ViewModel.SetXml(x, layoutBasePath)
    End Function

    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim xml As XElement
        ' The elements below the view model's XML root are copied into a new smartDisplaySettings
        ' root, so the saved document always has this root name.
        xml = <smartDisplaySettings/>
        xml.Add(_ViewModel.GetXml.Descendants)
        Return xml
    End Function

    <DisplayAttribute(Name:="SmartDisplay Settings", Description:="")>
    <ViewTileLayoutSetting>
    Public ReadOnly Property ViewModel As SmartDisplayViewModel

    Public Sub New()
        ' The view model is created before InitializeComponent, so ViewModel is not Nothing while
        ' the XAML is being loaded.
        _ViewModel = New SmartDisplayViewModel
        Me.InitializeComponent()

    End Sub

#Region "Me Loaded : Set Language"

    Private Sub Me_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EnterMethod()

        ' WPF formats bound values by the element's Language rather than the thread culture, so
        ' this line makes formatting follow the current culture.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ExitMethod()
    End Sub

#End Region

    ''' <summary>
    ''' Copies either the On set or the Off set of view-model values into the live display values.
    ''' In VB, `x &gt; ""` is true only for a non-empty string, and Nothing counts as empty, so an
    ''' unset image location clears the image and an unset text URL skips the fetch.
    ''' </summary>
    Private Async Sub UpdateDisplayFromHardwareStateAsync(isOn As Boolean)
        If isOn Then
            _ViewModel.TextSourceUrl = _ViewModel.TextSourceUrlOn
            _ViewModel.TextValue = _ViewModel.TextValueOn
            If _ViewModel.ImageLocationOn > "" Then
                _ViewModel.ImageLocation = _ViewModel.FullImageLocationOn
            Else
                _ViewModel.Image = Nothing
            End If
            _ViewModel.BackgroundColor = _ViewModel.BackgroundColorOn
            _ViewModel.TextColor = _ViewModel.TextColorOn
            ' The text is fetched again only when a source URL is set. Otherwise TextValueOn stays
            ' as the displayed text.
            If _ViewModel.TextSourceUrl > "" Then Await _ViewModel.UpdateDisplayAsync()
        Else
            _ViewModel.TextSourceUrl = _ViewModel.TextSourceUrlOff
            _ViewModel.TextValue = _ViewModel.TextValueOff
            If _ViewModel.ImageLocationOff > "" Then
                _ViewModel.ImageLocation = _ViewModel.FullImageLocationOff
            Else
                _ViewModel.Image = Nothing
            End If
            ' Only the Off state has a fallback background. With no BackgroundColorOff, the
            ' application's MainWindowTabBackgroundColor resource is used, so the tile matches the
            ' tab background.
            If _ViewModel.BackgroundColorOff IsNot Nothing Then
                _ViewModel.BackgroundColor = _ViewModel.BackgroundColorOff
            Else
                _ViewModel.BackgroundColor = CType(System.Windows.Application.Current.FindResource("MainWindowTabBackgroundColor"), System.Windows.Media.Color?)
            End If
            _ViewModel.TextColor = _ViewModel.TextColorOff
            If _ViewModel.TextSourceUrl > "" Then Await _ViewModel.UpdateDisplayAsync()
        End If
    End Sub

    Private Async Function GetLineStateAndUpdateDisplayAsync() As Task
        ' The line is queried only when an address with valid settings and a hardware manager are
        ' both present. Otherwise the display keeps its current values and only the auto update
        ' check runs.
        If _ViewModel.HardwareLineAddress IsNot Nothing AndAlso _ViewModel.HardwareLineAddress.HasValidLineSettings AndAlso _HardwareManager IsNot Nothing Then
            Try
                ' Any exception from the query is caught and dropped, so a failed read still
                ' reaches the auto update step below.
                Dim lineStateEnum = Await _HardwareManager.GetHardwareLineStateAsync(_ViewModel.HardwareLineAddress)
                ' Any state other than On, including unknown states, is shown as off.
                Dim isOn = (lineStateEnum = GaldeLio.HardCoreClient6.HardwareLineStateEnum.[On])
                UpdateDisplayFromHardwareStateAsync(isOn)
            Catch ex As Exception
            End Try
        End If
        ' Auto update starts last, after the first hardware-driven update, whether or not the line
        ' could be read.
        If _ViewModel.AutoUpdate Then
            _ViewModel.StartAutoUpdate()
        End If
    End Function
End Class

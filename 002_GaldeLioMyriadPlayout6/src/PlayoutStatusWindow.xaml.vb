' Backs a WPF window that shows playout status by exposing application-wide services as bindable
' properties: the database, media engine, hardware manager and the split manager of the first
' active station. When the window loads, it copies the active stations into AllStations, and the
' setter raises PropertyChanged so bindings refresh. The shared DisplayCommand reuses an open
' instance of the window if one exists, or creates a new one owned by the caller, then brings it
' forward. SelectedStationInfo pairs a station with a selection flag and its own settings.
Imports System.ComponentModel

Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.MultiStation
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6.Authentication
Imports GaldeLio.MyriadMediaEngineCore6

Imports Prism.Commands

''' <summary>
''' Interaction logic for PlayoutStatusWindow.xaml
''' </summary>
Friend Class PlayoutStatusWindow
    Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged Implimentation"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged so WPF bindings on this window re-read the named property.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    ' Create a WindowWatcher to save and restore this window's state.
    Private ReadOnly _WindowWatcher As Object = New WindowWatcher(Me)

#Region "Properties"

    ReadOnly Property MyriadDatabase As MyriadDatabase
        Get
            Return My.Application.MyriadDatabase
        End Get
    End Property

    ReadOnly Property MediaEngine As MediaEngine
        Get
            Return My.Application.MediaEngine
        End Get
    End Property

    Private Sub StatusWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HelperWpf.SetFrameworkElementCulture(Me)
        Me.Title = String.Format(My.Resources.GeneralResources.ValueStatusText, My.Application.Info.ProductName)
        ' Builds a new list on every load, so the setter's reference comparison always sees a
        ' different instance and notifies bindings.
        AllStations = New List(Of ActiveStationInfo)((From setting In My.Application.ActiveStations.Values Select setting).ToList)
    End Sub

    Private _AllStations As List(Of ActiveStationInfo)
    Public Property AllStations As List(Of ActiveStationInfo)
        Get
            Return _AllStations
        End Get
        Set
            ' List equality here is by reference. A first assignment always notifies, even when
            ' the new value is Nothing.
            If _AllStations Is Nothing OrElse Not _AllStations.Equals(Value) Then
                _AllStations = Value
                NotifyPropertyChanged(NameOf(AllStations)) ' Notify that the property value has changed.
            End If
        End Set
    End Property

    Public ReadOnly Property HardwareManager As HardwareManager
        Get
            Return My.Application.HardwareManager
        End Get
    End Property

    ''' <summary>
    ''' This property never raises PropertyChanged, so bindings read it only once unless refreshed
    ''' some other way.
    ''' </summary>
    Public ReadOnly Property SplitManagerConnection As ISplitManager
        Get
            ' Takes the first active station in enumeration order; when there are no active
            ' stations, the property returns Nothing.
            Dim activeStation = (From setting In My.Application.ActiveStations.Values Select setting).FirstOrDefault
            If activeStation IsNot Nothing Then
                Return activeStation.SplitManager
            End If
            Return Nothing
        End Get
    End Property
#End Region

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The dark-theme background hook is installed here because the window's native handle exists
    ''' once the source is initialized.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
        MyBase.OnSourceInitialized(e)
    End Sub

    Public Shared Property DisplayCommand As DelegateCommand(Of Window) = New DelegateCommand(Of Window)(AddressOf ExecuteDisplay)
    Shared Sub ExecuteDisplay(owner As Window)
        ' Only a newly created window gets the caller as its owner; a reused window keeps its
        ' existing owner.
        Dim look As PlayoutStatusWindow = HelperWpf.GetExistingWindow(Of PlayoutStatusWindow)("")
        If look Is Nothing Then
            look = New PlayoutStatusWindow()
            look.Owner = owner
        End If
        look.Show()
        ' Restores a minimized window before activating it.
        look.WindowState = WindowState.Normal
        look.BringIntoView()
        look.Activate()
    End Sub

End Class

Friend Class SelectedStationInfo

    Public Property StationInfo As StationInfo
    Public Property IsSelected As Boolean
    Public Property Settings As New MultiStationSettings
    Public ReadOnly Property Caption As String
        Get
            ' Returns Nothing while StationInfo is unset, instead of throwing.
            Return StationInfo?.ToString
        End Get
    End Property
End Class

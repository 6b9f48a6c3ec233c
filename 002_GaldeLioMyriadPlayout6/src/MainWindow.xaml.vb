' Main application window that exposes its layout panel and window watcher, and publishes property
' changes so bindings can refresh. It keeps the current database and that database's media object
' in step, and it watches media actions to hide the demo pack bar. When a station opens, a wrapped
' entry is added to the active station list. If a user is logged in, quick key bindings are
' enabled, and the window title is then refreshed.
#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI.Controls
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.SharedMediaResources
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.MyriadPlayout6.ControlBarItems
Imports GaldeLio.MyriadPlayout6.Converters
Imports GaldeLio.MyriadPlayout6.Listeners
Imports GaldeLio.MyriadPlayout6.ViewModels
Imports GaldeLio.MyriadPlayout6.Views
Imports GaldeLio.MyriadPlayout6.Windows
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Helpers
Imports GaldeLio.MyriadPlayoutCore6.ViewModels
Imports GaldeLio.MyriadPlayoutCore6.Views
Imports GaldeLio.MyriadPlayoutCore6.Windows
Imports Grpc.Core
Imports MyriadMediaCoreContracts
Imports Prism.Commands
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports GaldeLio.Common6.ComValue
Imports GaldeLio.MyriadPlayout6.Common
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Hardware.Forms
Imports GaldeLio.MyriadPlayoutCore6.Persistence

#End Region

#Region "Namespaces"

''' <summary>
''' Interaction logic for MainWindow.xaml.
''' </summary>
Partial Friend Class MainWindow
  Inherits System.Windows.Window
  Implements INotifyPropertyChanged, GongSolutions.Wpf.DragDrop.IDropTarget, IMainWindow
#Region "WarningSuppressions"
#Region "WarningSuppressions"
#End Region
#End Region

#Region "Fields & enums"
  Public ReadOnly Property WindowWatcher As WindowWatcher Implements IMainWindow.WindowWatcher
    Get
      Return _WindowWatcher
    End Get
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Callers pass names built with NameOf, so renaming a property also updates the name that is
  ''' raised here.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  Private _FinishedLoading As Boolean

  Private _ActiveStations As ObservableCollection(Of MainWindowActiveStation)
  Private _LoggedOutActiveStations As ObservableCollection(Of MainWindowActiveStation)
  Private _CloseStationCommand As DelegateCommand(Of ActiveStationInfo)
  Private _CurrentUser As MyriadUser
  Private _DisplayPreferencesCommand As DelegateCommand
  Private _ManageMyAccountCommand As DelegateCommand
  Private _SharedWebServiceHost As WebServiceHost
  Private _HardwareManager As HardwareManager
  Private _ShowLargeTabHeaders As Boolean
  Private _TestMediaEditRunning As Boolean
  Private _TestEnablersRunning As Boolean
  Private _LoginOutTestRunning As Boolean
  Private _ChangeLayoutTestRunning As Boolean
  Private _SmartInfoTestRunning As Boolean
  Private _RibbonLeakTestRunning As Boolean
  Private _ClockLeakTestRunning As Boolean
  Private _IsDemoPackBarVisible As Boolean
  Private _LiveReadScripts As List(Of MyriadDatabaseBase.LiveReadScriptInfo)
#End Region


#Region "IMainWindow Members & Private Variables"
  Public ReadOnly Property ContainingPanel As Panel Implements IMainWindowBasic.ContainingPanel
    Get
      Return MainGrid
    End Get
  End Property

  ''' <summary>
  ''' Nothing is assigned here; the method only raises change notices for MediaEngine and
  ''' MediaPlayers so that bindings read those values again once the window is ready.
  ''' </summary>
  Private Sub SetupWindow() Implements IMainWindowBasic.SetupWindow
    ___BRDebug.EnterMethod()
    ___BRDebug.Append("Notifying mediaEngine/Players/PlayersViewModel objects ready", DebugMode.Normal, DebugIndent.None)
    NotifyPropertyChanged(NameOf(MediaEngine))
    NotifyPropertyChanged(NameOf(MediaPlayers))
    ___BRDebug.ExitMethod("Success")
  End Sub

  Private _MyriadDatabase As MyriadDatabase
  Public Property MyriadDatabase As MyriadDatabase Implements IMainWindow.MyriadDatabase
    Get
      Return _MyriadDatabase
    End Get
    Set(value As MyriadDatabase)
      ' While no database is held, any value is stored and announced, including Nothing. After
      ' that, a value is only stored and announced when Equals says it differs from the current
      ' one.
      If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
        _MyriadDatabase = value
        ' The null-conditional makes the media object Nothing when the database is cleared, so the
        ' WithEvents field also stops receiving ActionEvent.
        _MyriadMedia = _MyriadDatabase?.Media
        NotifyPropertyChanged(NameOf(MyriadDatabase))
      End If
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Because this field is declared WithEvents, each assignment in the MyriadDatabase setter moves
  ''' the ActionEvent subscription to the new media object.
  ''' </summary>
  Private WithEvents _MyriadMedia As MyriadMedia
  Private Sub _MyriadMedia_ActionEvent(sender As MyriadMedia, e As MyriadMedia.MyriadMediaActionEventArgs) Handles _MyriadMedia.ActionEvent
    Select Case e.Action
      ' Only these three actions hide the demo pack bar, and nothing in this handler ever shows it
      ' again. Any other action leaves the bar as it was.
      Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.UpdatedMedia,
                MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.UpdatedMusicalCategories,
                MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.BatchChanged
        IsDemoPackBarVisible = False

    End Select
  End Sub

  Public Sub ProcessStationOpened(station As ActiveStationInfo) _
         Implements IMainWindow.ProcessStationOpened
    ' A Nothing station is ignored without any error and adds no list entry.
    If station Is Nothing Then Exit Sub

    ' Both building the wrapper and adding it happen inside the delegate passed to
    ' DispatchService.Invoke, not on the calling thread's own path.
    DispatchService.Invoke(Sub() ActiveStations.Add(CreateMainWindowActiveStation(station)))

    ' Quick key bindings are only turned on when a user is logged in. The title update is not
    ' awaited, so this method can return before the title changes.
    If CurrentUser IsNot Nothing Then DesktopAppShared.EnableQaeKeyBindings()
    DesktopAppShared.UpdateWindowTitleAsync(Me)
  End Sub
End Class
#End Region

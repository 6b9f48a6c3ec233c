' Menu, toolbar and drag-and-drop handlers for the main window. The report commands all use the
' first entry in ActiveStations, and their can-execute functions check that a station exists
' before Execute reads it. The live read scripts menu reloads its list each time it opens and
' shows a script in a single reused viewer window. The Replicate and Browse Remote Media commands
' are enabled by the same remote playout and permission checks, and without an item both fall back
' to the application's first active station id. Dashboards shown while logged out are bound to
' their station when loaded and released when unloaded.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports Prism.Commands
Imports GaldeLio.Common6
Imports GaldeLio.Common6.CustomWindows
Imports GaldeLio.Common6.Genres
Imports GaldeLio.Common6.Standards
Imports GaldeLio.HardCoreClient
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.Utilities
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Logging
Imports GaldeLio.MyriadPlayoutCore6.MainWindow
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UserControls
Imports GaldeLio.Common6.Converters
Imports GaldeLio.SmoothStream
Imports GaldeLio.SmoothStream.SmoothStream
Imports GaldeLio.Common6.Constants
Imports GaldeLio.Common6.Replication
Imports GaldeLio.Common6.Threading
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.Utilities
Imports GaldeLio.Directory
Imports GaldeLio.Directory.Entities
Imports GaldeLio.Multimedia
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6.UpdateEngines
Imports GaldeLio.MyriadDatabaseCore6.UpdateEngines.Constants
Imports GaldeLio.MyriadDatabaseCore6.MyriadDatabaseBase
Imports GaldeLio.MyriadDatabaseCore6.UpdateEngines.CommandInfos.Playlist
Imports GaldeLio.MyriadDatabaseCore6.UpdateEngines.CommandInfos.ProgOutput
Imports GaldeLio.MyriadMediaEditor6.UI.Dialogs
Imports GaldeLio.MyriadMediaEditorCore6.UI.Windows
Imports GaldeLio.MyriadMediaPlayout6.UI
Imports GaldeLio.MyriadMediaPlayout6.UI.Dialogs
Imports GaldeLio.MyriadPlayout6.Enums
Imports GaldeLio.Multimedia.Audio.DSP
Imports GaldeLio.Multimedia.Constants
Imports GaldeLio.Multimedia.Enums
Imports GaldeLio.Multimedia.MediaPlayers
Imports GaldeLio.MyriadPlayoutCore6.Timers
Imports GaldeLio.MyriadPlayoutCore6.UpdateEngine
Imports GaldeLio.MyriadPlayoutCore6.UI.Dialogs
Imports GaldeLio.MyriadPlayoutCore6.UI.UserControls
Imports GaldeLio.Themes.ThemeColourSet
Imports GaldeLio.Publishing
Imports GaldeLio.Publishing.Enums
Imports GaldeLio.Publishing.MyriadPlayoutStuff
Imports GaldeLio.Publishing.UI
Imports GaldeLio.Publishing.UpdateEngine
Imports GongSolutions.Wpf.DragDrop
Imports TagLib.Mpeg
Imports MediaSubtype = GaldeLio.Multimedia.Enums.MediaSubtype
Imports GaldeLio.Common6.Windows
Imports GaldeLio.Multimedia.Audio
Imports Telerik.Windows.Controls
Imports GaldeLio.Common6.UI.WindowsFormsIntegration
Imports GaldeLio.MyriadAX
Imports GaldeLio.MyriadCore6.Constants
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports Telerik.Windows
Imports Telerik.Windows.Controls.Map

Imports GaldeLio.Common6.Controls

Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged, IDropTarget, IMainWindow

#Region " Run Schedule Summary Report Command "

    ''' <summary>
    ''' Only the log of the first active station is reported, even when several stations are active.
    ''' </summary>
    Private Sub ExecuteRunScheduleSummaryReport()
        ReportManagement.RunScheduleSummaryReport(Me, ActiveStations.FirstOrDefault.ActiveStationInfo.MyriadLog)
    End Sub

#End Region

#Region " Run Schedule Discrepancies Report Command "

    Public ReadOnly Property RunScheduleDiscrepanciesReportCommand As DelegateCommand

    ''' <summary>
    ''' ExecuteRunScheduleDiscrepanciesReport dereferences FirstOrDefault directly, so it relies on
    ''' this check that at least one station is active.
    ''' </summary>
    Private Function CanExecuteRunScheduleDiscrepanciesReport() As Boolean
        Return ActiveStations.Count > 0
    End Function

    Private Sub ExecuteRunScheduleDiscrepanciesReport()
        ReportManagement.RunScheduleDiscrepanciesReport(Me, ActiveStations.FirstOrDefault.ActiveStationInfo.MyriadLog)
    End Sub

#End Region

#Region " Run AI Voice Link Creation Report Command "

    Public ReadOnly Property RunAiVoiceLinkCreationReportCommand As DelegateCommand

    Private Function CanExecuteAiVoiceLinkCreationReport() As Boolean
        Return HasActiveStation
    End Function

    Private Sub ExecuteAiVoiceLinkCreationReport()
        ' This report takes only the station id from the first station's log, not the log object.
        ReportManagement.RunAiVoiceLinkCreationReport(Me, ActiveStations.FirstOrDefault.ActiveStationInfo.MyriadLog.StationId)
    End Sub

#End Region

#Region " Run Scheduled Hour Info Report Command "

    Public ReadOnly Property RunScheduledHourInfoReportCommand As DelegateCommand

    Private Function CanExecuteRunScheduledHourInfoReport() As Boolean
        Return ActiveStations.Count > 0
    End Function

    Private Sub ExecuteRunScheduledHourInfoReport()
        ' The null-conditional chain passes Nothing as the log when no station is active, rather
        ' than throwing here.
        ReportManagement.ExecuteRunScheduledHourInfoReport(Me, ActiveStations.FirstOrDefault?.ActiveStationInfo?.MyriadLog, Nothing, Nothing)
    End Sub

#End Region

#Region "Drag Drop Handlers"

    ''' <summary>
    ''' Drag-over only switches tabs; it never sets an effect or accepts data. A drag with no data
    ''' or no visual target is flagged NotHandled so this window does not claim it.
    ''' </summary>
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        If dropInfo.VisualTarget Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        'If the preference for selecting tabs on dragover is disabled, then don't set it automatically
        If CurrentUser?.Preferences Is Nothing OrElse CurrentUser.Preferences.Layout.SelectTabOnDragOver Then
            ' Walks up the visual tree from the element under the cursor to find the RadTabItem
            ' that contains it.
            Dim tabItem = Xceed.Wpf.Toolkit.Core.Utilities.VisualTreeHelperEx.FindAncestorByType(Of RadTabItem)(dropInfo.VisualTarget)
            If tabItem IsNot Nothing Then
                ' The first drag over an unselected tab brings it forward. Once the tab is already
                ' selected, the drag is left NotHandled so other handlers can process it.
                If tabItem.IsSelected = False Then
                    tabItem.IsSelected = True
                Else
                    dropInfo.NotHandled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drop does no transfer work itself; it only flags drops that carry no data as not handled.
    ''' </summary>
    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
        End If
    End Sub

#End Region

    Public ReadOnly Property CheckForUpdatesCommand As DelegateCommand

    Public ReadOnly Property ActiveTasks As ActiveTasks

#Region " Demo Pack Bar "

    Public Property IsDemoPackBarVisible As Boolean
        Get
            Return _IsDemoPackBarVisible
        End Get
        Set(value As Boolean)
            ' Change notification is raised only when the value actually changes, so repeated
            ' hides do not refresh bindings.
            If _IsDemoPackBarVisible.Equals(value) = False Then
                _IsDemoPackBarVisible = value
                NotifyPropertyChanged("IsDemoPackBarVisible")
            End If
        End Set
    End Property

    Public ReadOnly Property HideDemoPackBarCommand As DelegateCommand

    Private Sub HideDemoPackBar()
        IsDemoPackBarVisible = False
    End Sub

    Public ReadOnly Property NeverShowDemoBarCommand As DelegateCommand

    ''' <summary>
    ''' Shows where the demo pack can still be downloaded, then hides the bar and persists
    ''' NeverShowDownloadBar. A failure while saving settings is swallowed, so the bar may reappear
    ''' next session while staying hidden now.
    ''' </summary>
    Private Sub NeverShowDemoBar()
        MessageBox.Show(My.Resources.PlayoutStringResources.ThereIsAMenuItemOnFileMenuToDownloadDemoPackText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        Try
            IsDemoPackBarVisible = False
            My.Settings.NeverShowDownloadBar = True
            My.Settings.Save()
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region " Searchable Header Menu "

    Public ReadOnly Property DownloadDemoPackCommand As DelegateCommand

#End Region

#Region " Live Read Scripts Menu "

    Public Property LiveReadScripts As List(Of LiveReadScriptInfo)
        Get
            ' The getter lazily replaces Nothing with an empty list, so bindings never receive
            ' Nothing even after the setter stores Nothing.
            If _LiveReadScripts Is Nothing Then
                _LiveReadScripts = New List(Of LiveReadScriptInfo)
            End If
            Return _LiveReadScripts
        End Get
        Set(value As List(Of LiveReadScriptInfo))
            ' List Equals is reference equality, so assigning a freshly read list always notifies,
            ' even if its contents match.
            If _LiveReadScripts Is Nothing OrElse _LiveReadScripts.Equals(value) = False Then
                _LiveReadScripts = value
                NotifyPropertyChanged("LiveReadScripts")
            End If
        End Set
    End Property

    Private Sub LiveReadScriptsMenu_SubmenuOpened(sender As Object, e As RoutedEventArgs) Handles LiveReadScriptsMenu.SubmenuOpened
        ' Re-reads the scripts each time the submenu opens so newly added files appear. With no
        ' database the result is Nothing, which the getter turns into an empty list.
        LiveReadScripts = MyriadDatabase?.ReadLiveReadScripts()
    End Sub

    Private Sub OpenLiveReadScriptsFolderMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles OpenLiveReadScriptsFolderMenuItem.Click
        If _MyriadDatabase IsNot Nothing Then
            Using p As New Process()
                p.StartInfo.FileName = "explorer.exe"
                ' The folder comes from the database's FileLocations, which requires the cast to
                ' MyriadDatabaseBase.
                p.StartInfo.Arguments = CType(_MyriadDatabase, MyriadDatabaseBase).FileLocations.Scripts
                p.Start()
            End Using
        End If
    End Sub

    Public ReadOnly Property ShowLiveReadScriptCommand As DelegateCommand(Of LiveReadScriptInfo)

    ''' <summary>
    ''' Shows a script in one shared viewer. The existing window is held as Object, so its members
    ''' are late-bound and resolved at run time. Any exception while reusing it is swallowed, and
    ''' control falls through to opening a new window.
    ''' </summary>
    Private Sub ExecuteShowLiveReadScript(arg As LiveReadScriptInfo)
        If arg IsNot Nothing Then
            'Reuses a script window that is already open
            Try
                Dim existingWindow As Object = Application.Current.Windows.Cast(Of Object)().Where(Function(f) TypeOf f Is SimpleHtmlWindow).FirstOrDefault
                If existingWindow IsNot Nothing Then
                    With existingWindow
                        If .WindowState = WindowState.Minimized Then .WindowState = WindowState.Normal
                        .LoadFromFile(arg.Reference)
                        .SetText(MyriadDatabase.ReadLiveReadScript(arg.Reference))
                        .FileTitle = IO.Path.GetFileNameWithoutExtension(arg.Reference)
                    End With
                    Exit Sub
                End If
            Catch ex As Exception
            End Try
            Dim simpleWindow = New SimpleHtmlWindow()
            AddHandler simpleWindow.Unloaded, AddressOf SimpleWindow_OnClose
            ' A positive stored width means a previous position was remembered. That position is
            ' restored and pulled back on screen; otherwise the viewer is centred over the main
            ' window.
            If My.Application.LiveScriptWindowLastPosition.Width > 0 Then
                simpleWindow.Left = My.Application.LiveScriptWindowLastPosition.Left
                simpleWindow.Top = My.Application.LiveScriptWindowLastPosition.Top
                simpleWindow.Width = My.Application.LiveScriptWindowLastPosition.Width
                simpleWindow.Height = My.Application.LiveScriptWindowLastPosition.Height
                simpleWindow.EnsureWindowIsOnScreen()
            Else
                simpleWindow.CenterOverElement(Me)
            End If
            ' The main window owns the viewer, so the viewer stays above it and is tied to its
            ' lifetime.
            simpleWindow.Owner = Me
            simpleWindow.Title = String.Format(My.Resources.PlayoutStringResources.SimplePageViewer0Text, arg.Header)
            simpleWindow.Show()
            simpleWindow.SetText(MyriadDatabase.ReadLiveReadScript(arg.Reference))
            simpleWindow.FileTitle = IO.Path.GetFileNameWithoutExtension(arg.Reference)
        End If
    End Sub

    Private Sub LoggedOutDashboard_OnLoaded(sender As Object, e As RoutedEventArgs)
        ' The view's DataContext supplies the station's database, id and Qae, which must all be
        ' set before StartTile is called. A view whose context is not an ActiveStationInfo is left
        ' idle.
        With CType(sender, DashboardView)
            Dim activeStationInfo = TryCast(.DataContext, ActiveStationInfo)
            If activeStationInfo IsNot Nothing Then
                .MyriadDatabase = activeStationInfo.MyriadDatabase
                .StationId = activeStationInfo.StationInfo.StationId
                .Qae = activeStationInfo.Qae
                .StartTile()
            End If
        End With
    End Sub

    Private Sub LoggedOutDashboard_OnUnloaded(sender As Object, e As RoutedEventArgs)
        With CType(sender, DashboardView)
            ' Reverses the loaded handler: the tile is stopped first, then the station references
            ' are cleared, and StationId is set to -1.
            .StopTile(False)
            .MyriadDatabase = Nothing
            .StationId = -1
            .Qae = Nothing
        End With
    End Sub

#End Region

#Region " Support Warning Dropdown"

    Private Sub SupportWarningButtonDropDownOpening(sender As Object, e As RoutedEventArgs)
        ' Points the dropdown content's bindings at this window, because popup content does not
        ' inherit the button's DataContext.
        Dim content As FrameworkElement = TryCast(TryCast(sender, RadDropDownButton).DropDownContent, FrameworkElement)
        If content IsNot Nothing Then
            content.DataContext = Me
        End If
    End Sub

    Private Sub SupportWarningMenuItem_OnPreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' The dropdown is closed explicitly after a menu item is released. Handled stays False so
        ' the click still reaches the menu item.
        e.Handled = False
        SupportWarningDropDownButton.IsOpen = False
    End Sub

#End Region

#Region " Replicate Command "

    Public ReadOnly Property ReplicateCommand As DelegateCommand(Of MainWindowActiveStation)

#Region " CanReplicate "

    Private Function CanReplicate(item As MainWindowActiveStation) As Boolean
        ' Comparing the nullable flag with False gives Nothing when any part of the chain is
        ' missing, and If treats that as false. So only an explicit False blocks here; otherwise
        ' the decision passes to the permission checks below.
        If _MyriadDatabase?.DatabaseSettings?.Remote?.ConnectToRemotePlayout = Not True Then
            Return False
        ElseIf CurrentUser?.MyriadPermissions?.General Is Nothing Then
            Return False
        Else
            ' Either database-settings or station-attribute editing rights are enough.
            Return CurrentUser.MyriadPermissions.General.CanEditDatabaseSettings OrElse CurrentUser.MyriadPermissions.General.CanEditStationAttributes
        End If
    End Function

#End Region

#Region " Replicate "

    Private Sub Replicate(item As MainWindowActiveStation)
        Dim stationId As Integer
        If item Is Nothing Then
            ' With no item, such as when invoked from a menu rather than a station entry, the
            ' application's first active station is used.
            stationId = My.Application.GetFirstActiveStationId()
        Else
            stationId = item.ActiveStationInfo.StationInfo.StationId
        End If
        ' The replication call is started without awaiting it, so this handler returns before
        ' replication finishes.
        DesktopAppShared.ReplicateAsync(Me, stationId)
    End Sub

#End Region

#End Region

#Region " Browse Remote Media Command "

    Public ReadOnly Property BrowseRemoteMediaCommand As DelegateCommand(Of MainWindowActiveStation)

#Region " CanBrowseRemoteMedia "

    Private Function CanBrowseRemoteMedia(item As MainWindowActiveStation) As Boolean
        ' Uses the same nullable comparison as CanReplicate: a missing database or setting does
        ' not block, only an explicit False does.
        If _MyriadDatabase?.DatabaseSettings?.Remote?.ConnectToRemotePlayout = Not True Then
            Return False
        ElseIf CurrentUser?.MyriadPermissions?.General Is Nothing Then
            Return False
        Else
            Return CurrentUser.MyriadPermissions.General.CanEditDatabaseSettings OrElse CurrentUser.MyriadPermissions.General.CanEditStationAttributes
        End If
    End Function

#End Region

#Region " BrowseRemoteMedia"

    Private Sub BrowseRemoteMedia(item As MainWindowActiveStation)
        ' Falls back to the first active station when the item or its station info is missing.
        ' Passing the id through Max with 0 raises a negative id to 0.
        Dim stationId As Integer = If(item?.ActiveStationInfo?.StationInfo Is Nothing, Max(My.Application.GetFirstActiveStationId(), 0), item.ActiveStationInfo.StationInfo.StationId)
        DesktopAppShared.BrowseRemoteMediaAsync(Me, stationId)
    End Sub

#End Region

#End Region

#Region " Controls "

#End Region

End Class

' Handles the main window's loading, its help, hardware, status and layout-editor menu items, and
' the per-station commands for now-playing information, station settings and database attributes.
' On load the window takes the thread culture, shows the update menu items only when updates are
' enabled, then updates its title and may open the version history page. The hardware dialog is
' filled with copies of the live device connections and line assignments; on OK those copies
' replace the stored settings, and the hardware manager is reloaded if the profile saves. Each
' station command is a Prism DelegateCommand whose CanExecute needs a station item and a
' permission flag on the current user, with a missing user or permission counting as False.
Imports System.ComponentModel
Imports System.IO
Imports Prism.Commands
Imports Telerik.Windows

Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6.Layouts
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayout6.Lists

Partial Friend Class MainWindow : Inherits Window : Implements INotifyPropertyChanged, GongSolutions.Wpf.DragDrop.IDropTarget, IMainWindow
#Region "Construction, Destruction"
    ''' <summary>
    ''' Built by the field initialiser, which runs after MyBase.New but before InitializeComponent,
    ''' so it is given the window before any XAML content exists.
    ''' </summary>
    Dim _WindowWatcher As New WindowWatcher(CType(Me, Window))

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()
        CreateCommands()
    End Sub
#End Region

#Region "Window Properties"

    ''' <summary>
    ''' Raised once the window handle exists, which is before the first render, so the background
    ''' hook is in place before anything is drawn.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        If TelerikMethods.Current.IsDarkTheme Then  ' Background colour needs to be set for dark themes to not flash white during the loading of a new window.  For Light themes using the white background causes the loading flash in colour contrast.
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

#Region "Window Loading"
    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EnterMethod()

        ' WPF formats bound dates and numbers with en-US unless Language is set, so this makes
        ' bindings follow the thread's culture.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name) ' Globalisation

        HardwareManager = My.Application.HardwareManager

        ' When Updates is Nothing, both update menu items keep the visibility set in XAML.
        If CType(PlayoutSettings, PlayoutSettingsCore).Updates IsNot Nothing Then
            With CType(PlayoutSettings, PlayoutSettingsCore).Updates.Settings
                CheckForUpdatesMenuSeparator.Visibility = If(.IsEnabled, Visibility.Visible, Visibility.Collapsed)
                CheckForUpdatesMenuItem.Visibility = If(.IsEnabled, Visibility.Visible, Visibility.Collapsed)
            End With
        End If

        _FinishedLoading = True

        ' Not awaited, so the version history check below runs without waiting for the title to
        ' change.
        DesktopAppShared.UpdateWindowTitleAsync(Me)
        DisplayVersionHistoryInformation(forceDisplay:=False)

        ExitMethod()
    End Sub

    Public ReadOnly Property LayoutManager As Layouts.LayoutManager Implements IMainWindowBasic.LayoutManager
        Get
            Return My.Application.LayoutManager
        End Get
    End Property

    Private Sub EditLayoutFileMenuItem_Click(sender As Object, e As RadRoutedEventArgs) Handles EditLayoutFileMenuItem.Click
        ' WindowCollection is not generic, hence the Cast. Only one layout editor is open at a
        ' time, and an existing one is focused rather than duplicated.
        Dim LayoutEditor = My.Application.Windows.Cast(Of Object).FirstOrDefault(Function(w) TypeOf w Is LayoutEditorWindow)
        If LayoutEditor IsNot Nothing Then
            LayoutEditor.Focus()
        Else
            Dim NewLayoutEditor As New LayoutEditorWindow With {.Owner = Me, .LayoutManager = LayoutManager}
            NewLayoutEditor.Show()
        End If
    End Sub

#End Region

    Public Property ShowLargeTabHeaders As Boolean
        Get
            Return _ShowLargeTabHeaders
        End Get
        Set(value As Boolean)
            ' Skips the resource lookups, the writes to every window and PropertyChanged when the
            ' value is unchanged.
            If Not _ShowLargeTabHeaders.Equals(value) Then
                _ShowLargeTabHeaders = value

                Dim TabHeight As Object
                If _ShowLargeTabHeaders Then
                    TabHeight = FindResource("MainWindowTabItemLargeHeight")
                Else
                    TabHeight = FindResource("MainWindowTabItemStandardHeight")
                End If

                ' Writes the same height into each main window's own resource dictionary, so
                ' toggling this in one window changes the tabs in all main windows.
                For Each Win In My.Application.AllMainWindows
                    CType(Win, FrameworkElement).Resources("MainWindowTabItemCurrentHeight") = TabHeight
                Next

                ' With no logged-in user the windows still change, but the preference is not
                ' stored.
                If CurrentUser IsNot Nothing Then
                    CurrentUser.Preferences.Layout.ShowLargeTabHeaders = _ShowLargeTabHeaders
                End If

                NotifyPropertyChanged(NameOf(ShowLargeTabHeaders))
            End If
        End Set
    End Property

    Private Sub FileExitMenu_Click(sender As Object, e As RoutedEventArgs) Handles FileExitMenu.Click
        ' Any exception from Close is discarded without a report.
        Try
            Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub HardwareSettingsMenu_Click(sender As Object, e As RoutedEventArgs) Handles HardwareSettingsMenu.Click
        Dim HardwareSettingsWindow As New MyriadPlayoutCore6.UI.Hardware.HardwareSettingsWindow
        HardwareSettingsWindow.Owner = Me

        ' The dialog edits copies made with GetCopy, so cancelling leaves the live connections
        ' untouched. Each view model also keeps its list index.
        With DirectCast(My.Application.HardwareManager, HardwareManagerBase).DeviceConnections
            For DeviceIndex = 0 To .Count - 1
                HardwareSettingsWindow.DeviceConnections.Add(New DeviceConnectionViewModel(DeviceIndex, .Item(DeviceIndex).GetCopy))
            Next
        End With

        With My.Application.PlayoutSettings.HardwareLineAssignments
            For LineAssignmentIndex = 0 To .Count - 1
                HardwareSettingsWindow.LineAssignments.Add(MyriadPlayoutCore6.Hardware.HardwareManager.GetCopyOfLineAssignment(.Item(LineAssignmentIndex)))
            Next
        End With

        ' ShowDialog returns a nullable Boolean, and only True applies the changes. False or
        ' Nothing skips straight to Close.
        If HardwareSettingsWindow.ShowDialog Then
            'Add an event to the Directory
            If My.Application.DirectoryDatabase IsNot Nothing Then
                ' Logged only when a directory database is configured, and not awaited.
                My.Application.AddEventToDirectoryAsync(New Directory6.EventItem(2001, 3, "", Directory6.DirectoryEventStatusEnum.Changed))
            End If

            ' Non Local Devices don't connect / disconnect as nicely as we need.  This is mainly for LAN Audio
            My.Application.PlayoutSettings.HardwareDeviceConnections.Clear()
            ' Both collections are cleared and rebuilt from the dialog in its order. Devices are
            ' keyed by list position, so after a removal the keys run 0 to n-1 again.
            For DeviceIndex = 0 To HardwareSettingsWindow.DeviceConnections.Count - 1
                My.Application.PlayoutSettings.HardwareDeviceConnections.Add(DeviceIndex, HardwareSettingsWindow.DeviceConnections(DeviceIndex).DeviceConnection)
            Next
            With My.Application.PlayoutSettings.HardwareLineAssignments
                .Clear()
                For LineAssignmentIndex = 0 To HardwareSettingsWindow.LineAssignments.Count - 1
                    .Add(HardwareSettingsWindow.LineAssignments(LineAssignmentIndex))
                Next
            End With

            ' The hardware manager is rebuilt only if SaveProfile returns True. Otherwise the
            ' in-memory settings hold the new values while the existing manager stays in use.
            If CType(My.Application.PlayoutSettings, PlayoutSettingsCore).SaveProfile Then
                My.Application.LoadHardwareManager()
                HardwareManager = My.Application.HardwareManager
            End If
        End If
        ' Reached whether the dialog was accepted or not.
        HardwareSettingsWindow.Close()
    End Sub

    Private Sub StationAttributesMenu_Click(sender As Object, e As RoutedEventArgs) Handles StationAttributesMenu.Click
        ' Takes the first active station, or Nothing when there is none or ActiveStations is
        ' Nothing. The execute method is called directly, so the command's CanExecute permission
        ' check is not applied here.
        ExecuteEditDatabaseAttributesAsync(ActiveStations?.FirstOrDefault)
    End Sub

    Private Sub MyriadTasksMenu_Click(sender As Object, e As RoutedEventArgs) Handles MyriadTasksMenu.Click
        My.Application.DisplayMyriadTasksWindow(Me)
    End Sub

    Private Sub OpenRecycleBinFolderMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles OpenRecycleBinFolderMenuItem.Click
        ' The recycle folder is the Recycle subfolder of the shared media location. Any failure to
        ' open it is reported together with the folder path.
        Dim RecycleFolder As String = Path.Combine(My.Application.SharedSettings.FileLocations.Media, "Recycle")
        Try
            Process.Start(RecycleFolder)
        Catch ex As Exception
            ReportError(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.OpeningRecycleFolderValueText, RecycleFolder), ex, False)
        End Try
    End Sub

    Private Sub VersionHistoryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles VersionHistoryMenuItem.Click
        DisplayVersionHistoryInformation(True)
    End Sub

    Private Sub DisplayVersionHistoryInformation(forceDisplay As Boolean)
        ' Builds the path by concatenation with a backslash, so the docs folder must sit beside
        ' the application directory.
        Dim LogViewerPath As String = My.Application.Info.DirectoryPath + "\Docs\MyriadPlayout6VersionHistory.html"
        Try
            ' A missing file does not throw here. .NET returns the earliest file time instead, so
            ' in mode 1 it never counts as newer.
            Dim FileLastWriteUtc = File.GetLastWriteTimeUtc(LogViewerPath)
            Dim ShowVersionHistory As Boolean = forceDisplay
            If Not ShowVersionHistory Then
                ' Registry value modes: 0 never shows the page, 1 shows it only when the file is
                ' newer than when it was last shown, and 2 always shows it. An absent value counts
                ' as 1, and any other number leaves the page hidden.
                Select Case BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, MyriadDatabaseCore6.SharedSettings.SharedHkcuRegistryKeyBase, "ShowVersionHistoryOnStartup", 1)
                    Case 0
                        ShowVersionHistory = False
                    Case 1
                        ' The stored value is marked UTC before comparing, and 2 seconds of slack
                        ' absorbs rounding. If it was last shown at 10:00:00, a file written at
                        ' 10:00:01 is skipped and one written at 10:00:03 is shown.
                        If FileLastWriteUtc > DateTime.SpecifyKind(My.Settings.LastVersionInformationDateUtc, DateTimeKind.Utc).AddSeconds(2) Then
                            ShowVersionHistory = True
                        End If
                    Case 2
                        ShowVersionHistory = True
                End Select
            End If
            If ShowVersionHistory Then 'always show or show if updated
                Try
                    Process.Start(LogViewerPath)
                Catch ex As Exception
                End Try
                ' Save out the fact that we have displayed this version history
                My.Settings.LastVersionInformationDateUtc = FileLastWriteUtc
                My.Settings.Save()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CommandProcessorCommandsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles CommandProcessorCommandsMenuItem.Click
        PlayoutCoreUIShared.DisplayAvailableMacroCommands(SharedSettings)
    End Sub

    Private Sub KeyboardShortcutsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles KeyboardShortcutsMenuItem.Click
        ' A missing document or missing HTML handler is silently ignored.
        Dim MenuItemPath As String = My.Application.Info.DirectoryPath + "\Docs\Myriad Playout v6 Keyboard Shortcuts.html"
        Try
            Process.Start(MenuItemPath)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StatusMenu_Click(sender As Object, e As RoutedEventArgs) Handles StatusMenu.Click
        PlayoutStatusWindow.ExecuteDisplay(Me)
    End Sub

    Private Sub DebugStatusMenu_Click(sender As Object, e As RoutedEventArgs) Handles DebugStatusMenu.Click
        DebugStatusWindow.ExecuteDisplay(Me)
    End Sub

#End Region

#Region "Active Station"

    ''' <summary>
    ''' The command parameter is the station row the command is invoked on.
    ''' </summary>
    Public ReadOnly Property SetStationNowPlayingCommand As New DelegateCommand(Of MainWindowActiveStation)(AddressOf SetStationNowPlaying, AddressOf CanSetStationNowPlaying)

    Private Function CanSetStationNowPlaying(item As MainWindowActiveStation) As Boolean
        If item Is Nothing Then Return False
        ' The null-conditional chain yields Nothing if the user or any permissions level is
        ' missing, and If turns that into False.
        Return If(CurrentUser?.MyriadPermissions?.StationConnections?.CanUpdateNowPlayingInformation, False)
    End Function

    Private Sub SetStationNowPlaying(activeStation As MainWindowActiveStation)
        EnterMethod2(DebugMode.Verbose, "")
        If activeStation?.ActiveStationInfo Is Nothing Then
            ExitMethod2(DebugMode.Verbose, "No Active Station Info")
            Return
        End If

        With activeStation.ActiveStationInfo

            ' The station's settings are read each time the command runs, so a change to
            ' AllowManualUpdate applies on the next invocation.
            If .MyriadDatabase.GetStationSettings(.StationInfo.StationId).NowPlaying.AllowManualUpdate = False Then
                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ThisStationDoesNotAllowManualSettingNowPlayingInformationText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                ExitMethod2(DebugMode.Verbose, "Manual send disabled")
                Return
            End If

            ' Only one NowPlayingWindow is kept. An existing one is brought forward even if it was
            ' opened for a different station.
            Dim NowPlayingWin As NowPlayingWindow = My.Application.Windows.Cast(Of Object).Where(Function(w) TypeOf w Is NowPlayingWindow).Select(Function(w) CType(w, NowPlayingWindow)).FirstOrDefault
            If NowPlayingWin IsNot Nothing Then
                Try
                    ' A minimised window is restored first, since activating it alone would leave
                    ' it minimised.
                    If NowPlayingWin.WindowState = WindowState.Minimized Then
                        NowPlayingWin.WindowState = WindowState.Normal
                    End If
                    NowPlayingWin.BringIntoView()
                    NowPlayingWin.Activate()
                Catch ex As Exception
                End Try
            Else
                Dim SetNowPlayingWin As New NowPlayingWindow(.StationInfo.StationId)
                SetNowPlayingWin.Owner = Me
                SetNowPlayingWin.Show()
                ' Tracked only when a new window is opened, not when an existing one is reused.
                WindowWatcher.TrackEvent("SetStationNowPlaying")
                ExitMethod2(DebugMode.Verbose, "")
            End If
        End With

    End Sub

#End Region

#Region "Station Settings"

    Public ReadOnly Property EditStationStationSettingsCommand As New DelegateCommand(Of MainWindowActiveStation)(AddressOf ExecuteEditStationStationSettingsAsync, AddressOf CanExecuteEditStationStationSettings)

    Private Function CanExecuteEditStationStationSettings(item As MainWindowActiveStation) As Boolean
        If item Is Nothing Then Return False

        ' Editing station settings is gated on the general CanEditDatabaseSettings permission, not
        ' on a station-connection permission.
        Return If(CurrentUser?.MyriadPermissions?.General?.CanEditDatabaseSettings, False)
    End Function

#End Region

#Region "Database Attributes"
    Public ReadOnly Property EditDatabaseAttributesCommand As New DelegateCommand(Of MainWindowActiveStation)(AddressOf ExecuteEditDatabaseAttributesAsync, AddressOf CanExecuteEditDatabaseAttributes)

    Private Function CanExecuteEditDatabaseAttributes(item As MainWindowActiveStation) As Boolean
        If item Is Nothing Then Return False
        ' The menu handler for station attributes calls the execute method directly, so this check
        ' applies only where the command itself is bound.
        Return If(CurrentUser?.MyriadPermissions?.General?.CanEditStationAttributes, False)
    End Function

#End Region


End Class

#Region "Partial Class Extras"
#End Region

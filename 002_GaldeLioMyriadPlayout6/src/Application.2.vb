' Part of the WPF application class that opens or reuses tool windows for the schedule log, segue
' editor and scheduled tasks, pushes the current Telerik palette into application resources, and
' gathers usage statistics for AppMetrics. Each window opener first searches
' My.Application.Windows for an existing instance and brings that forward; it creates a new owned
' window only when none matches. SendApplicationMetricsStatistics shares the _SendStatsInProgress
' flag, the statistics stopwatch and the once-per-UTC-day station summary date across calls. When
' background license reauthentication fails, the handler marshals to the dispatcher, shows an
' error and then queues a login prompt.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports GaldeLio.Common6.UI
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.Scheduling
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.MyriadPlayout6.Layouts
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.QapApi.LibSndFile
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.MyriadPlayoutSettings
Imports GaldeLio.Publishing6.UI
Imports GaldeLio.SmoothStream6
Imports Telerik.Windows.Controls
Imports NetSparkle
Imports GaldeLio.Common6

Partial Public Class Application
    Inherits System.Windows.Application
    Implements MyriadDatabaseCore6.IAppCallback
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised through NotifyPropertyChanged; the ExitInProgress setter raises it only when the
    ''' value actually changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Sub to display the ScheduleLogWindow
    Friend Sub ShowScheduleLogWindow(ByVal parentWindow As Window, ByVal e As IViewTileScheduledLog.ScheduleHoursEventArgs,
                                     ByVal displayShowScheduledLogOption As Boolean)
        ' Only the first ScheduleLogWindow found is checked, so if it belongs to another station a
        ' new window is opened beside it; for example, an open window for station 5 and a request
        ' for station 7 gives a second window.
        Dim ScheduleLogWindows = My.Application.Windows.Cast(Of Object) _
        .Where(Function(w) TypeOf w Is ScheduleLogWindow)
        Dim ScheduleLogWindow = DirectCast(ScheduleLogWindows.FirstOrDefault, ScheduleLogWindow)
        ' Reuse path: restore from minimized, switch to the requested mode and focus; any
        ' exception from these calls is swallowed and nothing new is opened.
        If ScheduleLogWindow IsNot Nothing AndAlso ScheduleLogWindow.ScheduleLogControl.StationId = e.StationId Then
            Try
                If ScheduleLogWindow.WindowState = WindowState.Minimized Then
                    ScheduleLogWindow.WindowState = WindowState.Normal
                End If
                ScheduleLogWindow.SetMode(e.Mode)
                ScheduleLogWindow.Focus()
            Catch ex As Exception

            End Try
        Else
            ' Owner is set to parentWindow, so under WPF rules the new window stays above its
            ' owner and closes when the owner closes.
            ScheduleLogWindow = New ScheduleLogWindow(e.Database, e.StationId, e.Mode, displayShowScheduledLogOption,
                                                      e.StartHourUtc, e.EndHourUtc, My.Application) With {.Owner = parentWindow}
            ScheduleLogWindow.Show()
            AddHandler ScheduleLogWindow.Unloaded, AddressOf ScheduleLogWindow_Unloaded
        End If
    End Sub

    Friend Sub SegEditItemEventHandler(sender As IViewTileScheduledLog, e As IViewTileScheduledLog.SegEditLogItemEventArgs)

        ' Every open window is scanned; the first segue editor for the same station is reused, and
        ' the method returns so that station never gets a second editor.
        For Each Obj In My.Application.Windows
            If TypeOf Obj Is SegueEditorWindow Then
                Dim OpenSegEditWindow As SegueEditorWindow = Obj
                If OpenSegEditWindow.SegEditView.StationId = e.StationId Then
                    Try
                        ' A hidden editor is shown again before it is restored and focused;
                        ' failures in these steps are swallowed.
                        If Not OpenSegEditWindow.IsVisible Then
                            OpenSegEditWindow.Show()
                        End If
                        If OpenSegEditWindow.WindowState = WindowState.Minimized Then
                            OpenSegEditWindow.WindowState = WindowState.Normal
                        End If
                        OpenSegEditWindow.Focus()
                    Catch ex As Exception
                    End Try
                    ' DisplaySegue sits outside the Try, so an exception while loading the item
                    ' reaches the caller.
                    OpenSegEditWindow.DisplaySegue(e.Item, e.RelatedItems)
                    Return
                Else
                    OpenSegEditWindow = Nothing
                End If
            End If
        Next
        ' The owner defaults to the main window, and Window.GetWindow(sender) then replaces it
        ' with the window hosting the view tile; if that call throws, the main window stays as
        ' owner.
        Dim owner As Window = My.Application.MainWindow
        Try
            owner = Window.GetWindow(sender)
        Catch ex As Exception
        End Try

        Dim SegEditWindow = New SegueEditorWindow() With {.Owner = owner}
        ' The editor's view is bound to the database and station before it is positioned and
        ' shown.
        My.Application.SetupViewTile(SegEditWindow.SegEditView, e.Database, e.StationId)

        ' A saved position is used only when its width is positive; a zero width, or missing
        ' preferences anywhere along the chain, falls back to centering the window over the
        ' sender.
        If My.Application?.CurrentUser?.Preferences?.SegEdit IsNot Nothing Then
            If My.Application.CurrentUser.Preferences.SegEdit.LastSegueEditorWindowPosition.Width > 0 Then
                With My.Application.CurrentUser.Preferences.SegEdit.LastSegueEditorWindowPosition
                    SegEditWindow.Left = .Left
                    SegEditWindow.Top = .Top
                    SegEditWindow.Width = .Width
                    SegEditWindow.Height = .Height
                End With
                ' Runs after the saved bounds are copied, so it acts on the restored Left, Top,
                ' Width and Height.
                HelperWpf.EnsureWindowIsOnScreen(SegEditWindow)
            Else
                HelperWpf.CenterOverElement(SegEditWindow, sender)
            End If
        Else
            HelperWpf.CenterOverElement(SegEditWindow, sender)
        End If

        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(1, HardCoreClient6.HardwareLineStateEnum.StrobeOff, TimeSpan.FromSeconds(1), "SegEditWindowOpened")
        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(2, HardCoreClient6.HardwareLineStateEnum.StrobeOn, TimeSpan.FromSeconds(1), "SegEditWindowOpened")

        SegEditWindow.Show()
        ' As on the reuse path, the item is displayed only after Show; the Unloaded handler is
        ' attached last.
        SegEditWindow.DisplaySegue(e.Item, e.RelatedItems)
        AddHandler SegEditWindow.Unloaded, AddressOf SegEditWindow_Unloaded
    End Sub


    ' open the EditScheduledMyriadTasksWindow
    Friend Sub DisplayMyriadTasksWindow(sender As Window)
        ' Only one scheduled tasks window is kept; an existing one is restored from minimized (not
        ' focused) and the method returns. Any exception during the lookup is swallowed and falls
        ' through to creating a new window.
        Try
            Dim Windows = From w In System.Windows.Application.Current.Windows.Cast(Of Object)
                          Where TypeOf w Is EditScheduledMyriadTasksWindow
            Dim Win = Windows.FirstOrDefault
            If Win IsNot Nothing Then
                With Win
                    If .WindowState = WindowState.Minimized Then
                        .WindowState = WindowState.Normal
                    End If
                End With
                Return
            End If
        Catch ex As Exception
        End Try
        ' The new window receives this application's database, current user and directory
        ' database, and is owned by the calling window.
        Dim MyriadTasksWindow As Window = New EditScheduledMyriadTasksWindow(Me.MyriadDatabase, Me.CurrentUser, Me.DirectoryDatabase)
        MyriadTasksWindow.Owner = sender
        MyriadTasksWindow.Show()
    End Sub

    ''' <summary>
    ''' Copies Office2019 palette colours into application resource keys. The Light theme first
    ''' overrides AlternativeBackgroundColor with an opaque grey, with each channel at E3, so the
    ''' tab backgrounds and MediaItem defaults set below use that grey. Dark keeps the palette's own
    ''' value.
    ''' </summary>
    Public Sub UpdateTheme()
        Select Case TelerikMethods.Current.Theme
            Case TelerikMethods.ThemeEnum.Light
                Office2019Palette.Palette.AlternativeBackgroundColor = System.Windows.Media.Color.FromArgb(&HFF, &HE3, &HE3, &HE3)
                ' In both themes the "Dark" background keys receive the main background colour;
                ' only the Light case changes the alternative background.
                System.Windows.Application.Current.Resources("MainWindowBackgroundDarkColor") = Office2019Palette.Palette.MainBackgroundColor
                System.Windows.Application.Current.Resources("MainWindowBackgroundDarkBrush") = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)
            Case TelerikMethods.ThemeEnum.Dark
                System.Windows.Application.Current.Resources("MainWindowBackgroundDarkColor") = Office2019Palette.Palette.MainBackgroundColor
                System.Windows.Application.Current.Resources("MainWindowBackgroundDarkBrush") = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)
        End Select
        System.Windows.Application.Current.Resources("MainWindowBackgroundColor") = Office2019Palette.Palette.MainBackgroundColor
        System.Windows.Application.Current.Resources("MainWindowForegroundColor") = Office2019Palette.Palette.MainForegroundColor
        System.Windows.Application.Current.Resources("MainWindowForegroundBrush") = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)

        System.Windows.Application.Current.Resources("MainWindowTabForegroundColor") = Office2019Palette.Palette.MainForegroundColor
        System.Windows.Application.Current.Resources("MainWindowTabForegroundBrush") = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)

        Dim HeaderSelectedColor = Office2019Palette.Palette.AlternativeBackgroundColor
        Dim HeaderSelectedBrush = New SolidColorBrush(HeaderSelectedColor)
        ' One brush instance is shared by the tab background, selected header and header focus
        ' keys.
        System.Windows.Application.Current.Resources("MainWindowTabBackgroundColor") = HeaderSelectedColor
        System.Windows.Application.Current.Resources("MainWindowTabBackgroundBrush") = HeaderSelectedBrush
        System.Windows.Application.Current.Resources("TabStripHeaderSelectedColor") = HeaderSelectedColor
        System.Windows.Application.Current.Resources("TabStripHeaderSelectedBrush") = HeaderSelectedBrush
        System.Windows.Application.Current.Resources("TabStripHeaderFocusBrush") = HeaderSelectedBrush

        ' Unselected tab headers take the palette's read-only background colour.
        Dim HeaderColor = Office2019Palette.Palette.ReadOnlyBackgroundColor
        Dim HeaderBrush = New SolidColorBrush(HeaderColor)
        System.Windows.Application.Current.Resources("TabStripHeaderColor") = HeaderColor
        System.Windows.Application.Current.Resources("TabStripHeaderBrush") = HeaderBrush

        Dim HeaderTextColor = Office2019Palette.Palette.MainForegroundColor
        Dim HeaderTextBrush = New SolidColorBrush(HeaderTextColor)
        System.Windows.Application.Current.Resources("TabStripTextColor") = HeaderTextColor
        System.Windows.Application.Current.Resources("TabStripTextBrush") = HeaderTextBrush

        Dim KeyboardFocusBrush = New SolidColorBrush(Office2019Palette.Palette.AccentBackgroundColor)
        System.Windows.Application.Current.Resources("TabStripKeyboardFocusBrush") = KeyboardFocusBrush

        ' Static defaults used by media items and log rows; LogItemViewModel copies from
        ' MediaItem, so these two lines must stay after the MediaItem assignments.
        MediaItem.DefaultBackColor = Office2019Palette.Palette.AlternativeBackgroundColor
        MediaItem.DefaultTextColor = Office2019Palette.Palette.MainForegroundColor
        LogItemViewModel.DefaultBackColor = MediaItem.DefaultBackColor
        LogItemViewModel.DefaultTextColor = MediaItem.DefaultTextColor
    End Sub

    ''' <summary>
    ''' CallerMemberName fills in the calling member's name when no name is passed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional ByVal propName As String = "")
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Must be assigned before SetMainSplashAction is called; that method uses it without a null
    ''' check.
    ''' </summary>
    Friend MainSplash As Common6.UI.SplashScreen
    ''' <summary>
    ''' Nothing until the first statistics send completes; each send stops it on entry and restarts
    ''' it only when the whole send succeeds.
    ''' </summary>
    Private _TimeSinceLastStatisticsStopwatch As Stopwatch

    Friend Sub SetMainSplashAction(ByVal action As String)
        MainSplash.SetCurrentAction(action)
    End Sub

    Private WithEvents _AppTimer As System.Timers.Timer
    ''' <summary>
    ''' A call that arrives while another send is running returns without doing anything; it is not
    ''' queued. The Finally clears the flag, so an exception does not block later sends. Additions
    ''' go into the props copy, so the caller's sharedProps stays unchanged.
    ''' </summary>
    Private Sub SendApplicationMetricsStatistics(ByVal sharedProps As Dictionary(Of String, String))
        If Not _SendStatsInProgress Then
            _SendStatsInProgress = True
            Try
            _TimeSinceLastStatisticsStopwatch?.Stop()

            Dim props = New Dictionary(Of String, String)(sharedProps)
            Dim metrics = New Dictionary(Of String, Double)()

            If MyriadDatabase IsNot Nothing Then
                ' The integer count is implicitly converted to a string for the dictionary.
                props("numberOpenStations") = My.Application.ActiveStations.Count

                If LicenseManager IsNot Nothing Then
                    ' licenseType is "evaluation", the licensed type's name, or "none" when there
                    ' is no license manager.
                    If LicenseManager.IsEvaluationLicense Then
                        props("licenseType") = "evaluation"
                    Else
                        props("licenseType") = My.Application.AllowedFeatures.LicenseType.ToString()
                    End If
                Else
                    props("licenseType") = "none"
                End If

                If MyriadDatabase?.DatabaseSettings IsNot Nothing Then
                    With MyriadDatabase
                        Dim nextSummaryDate = .DatabaseSettings.LastSettingsSummarisedUtc
                        Dim nowDate = DateTime.UtcNow
                        ' Only calendar dates in UTC are compared; for example, a last summary at
                        ' 23:50 and a check at 00:10 the next day counts as a new day and triggers
                        ' the database summaries.
                        If nowDate.Date > nextSummaryDate.Date Then
                            .SendDatabaseStatisticsAsync(sharedProps, True)

                            If DirectoryDatabase IsNot Nothing Then
                                With DirectoryDatabase
                                    ' The directory database gets its own copy of sharedProps.
                                    .SendDatabaseStatisticsAsync(New Dictionary(Of String, String)(sharedProps), True)
                                    .SendMetrics(True, sharedProps)
                                End With
                            End If
                        End If

                        Dim nextStationSummaryDate = .DatabaseSettings.LastStationSettingsSummarisedUtc
                        If nowDate.Date > nextStationSummaryDate.Date Then

                            ' ToList takes a snapshot, so stations opening or closing during the
                            ' loop do not break the enumeration.
                            For Each activeStation In ActiveStations.Values.ToList()
                                activeStation?.MyriadLog?.StationSettings?.SendStationSettingsMetrics(sharedProps)
                                .SendStationStatisticsAsync(activeStation.StationInfo.StationId, sharedProps, True)
                            Next

                            ' Recording the date makes later sends on the same UTC day skip the
                            ' per-station block.
                            .DatabaseSettings.SetLastStationSettingsSummarisedDate()
                        End If
                    End With
                End If
            End If

            With My.Application.ActiveStations
                props("openStationsCount") = .Count.ToString
                ' Playout and split-player stations are counted separately; a station is "on air"
                ' only when its control object exists and IsController is True.
                props("openPlayoutStationsCount") = (.Values.Where(Function(v) v.StationInfo.StationType = StationInfo.StationTypeEnum.Playout).Count).ToString
                Dim openOnAirPlayoutStationsCount = .Values.Where(Function(v) v.StationInfo.StationType = StationInfo.StationTypeEnum.Playout AndAlso
                                       v.OnAir IsNot Nothing AndAlso v.OnAir.IsController).Count()

                props("openOnAirPlayoutStationsCount") = openOnAirPlayoutStationsCount.ToString()
                ' The on-air counts go into both the string props and the numeric metrics, and are
                ' also tracked as standalone metrics below.
                metrics("openOnAirPlayoutStationsCount") = openOnAirPlayoutStationsCount

                props("openSplitPlayerStationsCount") = (.Values.Where(Function(v) v.StationInfo.StationType = StationInfo.StationTypeEnum.SplitPlayer).Count).ToString
                Dim openOnAirSplitPlayerStationsCount = .Values.Where(Function(v) v.StationInfo.StationType = StationInfo.StationTypeEnum.SplitPlayer AndAlso
                                       v.SplitManager?.OnAirControl IsNot Nothing AndAlso v.SplitManager.OnAirControl.IsController).Count()
                props("openOnAirSplitPlayerStationsCount") = openOnAirSplitPlayerStationsCount.ToString()
                metrics("openOnAirSplitPlayerStationsCount") = openOnAirSplitPlayerStationsCount
                AppMetrics.TrackMetric("App.OnAirPlayoutCount", openOnAirPlayoutStationsCount)
                AppMetrics.TrackMetric("App.OnAirSplitPlayerCount", openOnAirSplitPlayerStationsCount)

                ' Detailed status comes only from the first entry in ActiveStations.Values. The
                ' encoder and OCP keys are left out when those lists are empty, unlike the
                ' "notAvailable" values used for the other parts.
                If (.Count > 0) Then
                    Dim station = My.Application.ActiveStations.Values.First()

                    If station.OnAir IsNot Nothing Then
                        With station.OnAir
                            props("onAirControlStatus") = .Status.ToString()
                        End With
                    Else
                        props("onAirControlStatus") = "notAvailable"
                    End If

                    If station.Encoders.Count > 0 Then
                        With station.Encoders.First()
                            props("encoderConnectionStatus") = .ConnectionStatus.ToString()
                        End With
                    End If

                    If station.Ocps.Count > 0 Then
                        With station.Ocps.First()
                            props("ocpConnectionStatus") = .OcpConnectionStatus.ToString()
                        End With
                    End If

                    If station.SplitManager IsNot Nothing Then
                        With station.SplitManager
                            props("splitManagerConnectionStatus") = .ConnectionStatus.ToString()
                        End With
                    Else
                        props("splitManagerConnectionStatus") = "notAvailable"
                    End If

                    If station.Qae IsNot Nothing Then
                        With station.Qae
                            props("qaeMode") = .QaeState.Mode.ToString()
                            props("qaeIsRunning") = .QaeState.IsRunning.ToString()
                            ' The QAE's own metrics are sent with the shared properties, not the
                            ' props built here.
                            .SendMetrics(True, sharedProps)
                        End With
                    Else
                        props("qaeMode") = "notAvailable"
                        props("qaeIsRunning") = "notAvailable"
                    End If

                End If
            End With

            ' Using disposes the Process handle. The / operator produces a Double, so for example
            ' 1536 bytes gives "1.5" rather than a whole number.
            Using currentProcess = Process.GetCurrentProcess()
                props("WorkingSetKB") = (currentProcess.WorkingSet64 / 1024).ToString()
                props("PagedMemorySizeKB") = (currentProcess.PagedMemorySize64 / 1024).ToString()
                props("ThreadCount") = currentProcess.Threads().Count.ToString()
            End Using
            props("LoginCount") = LoginCount.ToString()
            props("smxMode") = CInt(AudioPlayer.SMXVersion).ToString()
            ' The theme enum's integer value is implicitly converted to a string.
            props("Theme") = CInt(TelerikMethods.Current.Theme)
            If LayoutManager IsNot Nothing Then
                props("LayoutChangeCount") = LayoutManager.LayoutChangeCount.ToString()
            End If
            AppMetrics.TrackEvent("App.Statistics", props, metrics)

            ' App.Settings is a separate event; both settings objects fill a fresh copy of
            ' sharedProps.
            Dim propsSettings As New Dictionary(Of String, String)(sharedProps)
            Me.PlayoutSettings.FillMetricsStatistics(propsSettings)
            Me.SharedSettings.FillMetricsStatistics(propsSettings)
            AppMetrics.TrackEvent("App.Settings", propsSettings)

            If MainPlayoutWindow?.LayoutManager?.ActiveLayout IsNot Nothing Then
                MainPlayoutWindow.LayoutManager.ActiveLayout.SendMetricsStatistics("ActiveLayout", sharedProps)
            End If
            If _MediaEngine IsNot Nothing Then
                _MediaEngine.SendMetricsStatistics(sharedProps)
            End If
            _MediaEngine?.SendMetrics(True, sharedProps)

            If HardwareManager IsNot Nothing Then
                HardwareManager.SendMetricsStatistics(sharedProps)
            End If

            ' Reached only when every step above succeeded; on an exception the stopwatch stays
            ' stopped.
            If _TimeSinceLastStatisticsStopwatch Is Nothing Then
                _TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew()
            Else
                _TimeSinceLastStatisticsStopwatch.Restart()
            End If
            Finally
                _SendStatsInProgress = False
            End Try
        End If
    End Sub

    Private _ExitInProgress As Boolean
    ''' <summary>
    ''' Public read, Friend write; listeners are notified only on a real change.
    ''' </summary>
    Public Property ExitInProgress As Boolean
        Get
            Return _ExitInProgress
        End Get
        Friend Set(value As Boolean)
            If (_ExitInProgress.Equals(value) = False) Then
                _ExitInProgress = value
                NotifyPropertyChanged("ExitInProgress")
            End If
        End Set
    End Property

    Private _SharedSettings As MyriadDatabaseCore6.SharedSettings
    ''' <summary>
    ''' Plain property with no change notification.
    ''' </summary>
    Public Property SharedSettings As MyriadDatabaseCore6.SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(value As MyriadDatabaseCore6.SharedSettings)
            _SharedSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Reported as LoginCount in the statistics.
    ''' </summary>
    Private LoginCount As Long
    ' If JSON parse failed for background auth, log error and give user option to re-enter credentials
    Private Sub _LicenseManager_BackgroundReauthenticationFailed(licenseProvider As Licensing6.AuthenticatedLicenseProvider, e As Licensing6.BackgroundReauthenticationFailedEventArgs) Handles _LicenseManager.BackgroundReauthenticationFailed
        If System.Windows.Application.Current.Dispatcher IsNot Nothing AndAlso Not System.Windows.Application.Current.Dispatcher.HasShutdownStarted Then
            System.Windows.Application.Current.Dispatcher.InvokeAsync(
                Sub()
                    Dim sb = New StringBuilder()
                    Dim ex = e.Errors
                    If (e.TokenSuccess.Value AndAlso ex IsNot Nothing) Then
                        sb.AppendLine($"BackgroundReauthentication JSON parse failed to authenticate with upgrade server or water marking server. {ex.Message}")
                    Else
                        sb.AppendLine(
                            HttpStatusDescription.GetDescription(
                                e.TokenContent, e.TokenStatus))
                    End If
                    HelperWpf.ShowMessageBoxCopyError(sb.ToString(), "Error Authenticating")

                    ' The login prompt is queued as a separate dispatcher operation, so it runs
                    ' after the message box call returns.
                    Dispatcher.InvokeAsync(
                    Sub()
                        PromptForLogin(LoginReasonEnum.MainMenuLogin, True)
                    End Sub)
                End Sub)
        End If
    End Sub

End Class

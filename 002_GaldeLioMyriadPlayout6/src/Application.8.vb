' Starts the WPF Playout application. It reads command-line switches for culture, theme, silent
' mode, forced layout and auto-restart, sets up debug output and metrics, and stops early if
' another instance is running or system disk space is short. A splash screen is shown before
' awaiting StartApplicationAsync so it can keep updating while loading runs. A non-zero result
' from that call closes the splash and ends the process with the same code. On success, a main
' window and any secondary windows are sized to screens ordered left to right, set up, shown
' maximised, and then stations, the web listener, update handling, licensing and the login prompt
' follow.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.SplashScreen
Imports GaldeLio.Directory6.UI
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayout6.MyriadCoreCommon6.Settings
Imports GaldeLio.SmoothStream6
Imports Grpc.Core

Partial Public Class Application
    Inherits System.Windows.Application

    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX"

        ' The culture value is applied only when it is non-empty, because any non-empty string
        ' compares greater than an empty one.
        Dim lCurrentCulture As String = GetStringSection2(Environment.CommandLine, "/culture", "=", False, " ", True)
        If lCurrentCulture > "" Then
            HelperWpf.SetApplicationDefaultCulture(lCurrentCulture)
        End If

        ' Dark theme is the default when the command line carries no theme switch.
        Dim lUseDarkMode As Boolean = True

        ' The ask switches must be tested before "/dark" and "/light" because IndexOf matches
        ' substrings. "/darkmodeask" contains "/dark" and "/lightthemeask" contains "/light", so
        ' testing the short switches first would skip the question.
        If (Environment.CommandLine.IndexOf("/darkmodeask", StringComparison.InvariantCultureIgnoreCase) >= 0) Or
           (Environment.CommandLine.IndexOf("/darkthemeask", StringComparison.InvariantCultureIgnoreCase) >= 0) Or
           (Environment.CommandLine.IndexOf("/lightmodeask", StringComparison.InvariantCultureIgnoreCase) >= 0) Or
           (Environment.CommandLine.IndexOf("/lightthemeask", StringComparison.InvariantCultureIgnoreCase) >= 0) Then
            If System.Windows.MessageBox.Show(MyriadDatabaseCore6.My.Resources.DatabaseResources.DoYouWantToRunMyriadUsingDarkThemeQuestionText,
                   GetApplicationTitle(),
                   MessageBoxButton.YesNo,
                   MessageBoxImage.Question) = MessageBoxResult.Yes Then
                lUseDarkMode = True
            Else
                lUseDarkMode = False
            End If
        ElseIf Environment.CommandLine.IndexOf("/dark", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            lUseDarkMode = True
        ElseIf Environment.CommandLine.IndexOf("/light", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            lUseDarkMode = False
        End If

        ' The theme is merged into the application resources before the splash and the windows are
        ' created, so they pick it up.
        TelerikMethods.SetTheme(If(lUseDarkMode,
                    TelerikMethods.ThemeEnum.Dark,
                    TelerikMethods.ThemeEnum.Light),
                 My.Application.Resources.MergedDictionaries)
        UpdateTheme()

        ' Debug output is set up from the raw arguments before EnterMethod and before the library
        ' SetDebugMode calls that follow.
        InitDebug(Environment.GetCommandLineArgs.ToList())

        EnterMethod()

        ' CmdLineSilent is passed on later to the disk space check, the web listener and the login
        ' prompt.
        CmdLineSilent = (Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0)

        Append("Setting library debug modes", DebugMode.Standard, DebugIndent.None)
        Common6.CommonShared.SetDebugMode(SharedConfig)
        CommonUIShared.SetDebugMode(SharedConfig)
        DirectoryUIShared.SetDebugMode(SharedConfig)
        MediaEngCoreUIShared.SetDebugMode(SharedConfig)
        DbCoreUIShared.SetDebugMode(SharedConfig)
        PlayoutCoreUIShared.SetDebugMode(SharedConfig)
        AudioMonitorCore6.AudioMonitorShared.SetDebugMode(SharedConfig)
        Publishing6.PublisherCoreShared.SetDebugMode(SharedConfig)
        ' Hardware debugging is set up only when a non-zero debug mode is active.
        If ___BRDebug.DebugMode <> 0 Then
            Hardware6.InitDebug("")
        End If

        ' Exit code 99 marks an already running instance and 95 marks low disk space, so the
        ' caller can tell the two early exits apart.
        If IsApplicationAlreadyRunning(False) Then
            Shutdown(99)
            Exit Sub
        End If

        ' 536870912 bytes is 512 MiB of free system disk space.
        If Not GeneralEx.CheckAvailableSystemDiskSpace(536870912L, CmdLineSilent) Then
            Shutdown(95)
            Exit Sub
        End If

        AppMetrics.InitializeApplication(New Common6.Metrics.InitMetricsParams("InstrumentationKey=00000000-0000-0000-0000-000000000000;IngestionEndpoint=https://northeurope-2.in.applicationinsights.azure.com/;LiveEndpoint=https://northeurope.livediagnostics.monitor.azure.com/",
                                                               PLAYOUT6_RAYGUN_APIKEY,
                                                               True),
                                         "Playout")
        Common6.Metrics.SetRaygunUserId(My.Computer.Name)

        ' With this switch, the stored flags for the last running state and the last on-air
        ' control are cleared for Playout.
        If Environment.CommandLine.IndexOf("/DisableAutoRestart", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout, False)

            PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.Playout, False)
        End If

        ' The subscriber is attached to EventNotifier before the splash and the loading begin.
        EventSubscriber = New EventSubscriber
        EventSubscriber.Subscribe(EventNotifier)

        Dim splashInfo As SplashInfoClass = SplashInfoClass.GetFromVbAssembly(Info)
        splashInfo.ProductColorHigh = Colors.ForestGreen
        splashInfo.ProductColorLow = Colors.Green
        splashInfo.ProduceHeadline = "Myriad 6"
        splashInfo.ProductSubTitle = "Playout"
        splashInfo.ProductName = "Playout"
        splashInfo.UnderlayLogoImage = CType(My.Application.FindResource("MyriadPlayoutLogo900Image"), BitmapImage)

        MainSplash = New Common6.UI.SplashScreen(splashInfo)
        ' The splash is not kept topmost, so message boxes raised during loading are not hidden
        ' behind it.
        SplashIsTopMost = False

        MainSplash.ShowModernMyriadSplash()
        MainSplash.TopMost = SplashIsTopMost
        ' Startup waits for the splash fade-in to finish before the loading work starts.
        MainSplash.Dialog.WaitForFadeInToComplete()

        ' Upgrade copies user settings saved by an earlier application version. The flag is then
        ' cleared and saved so the copy runs once, and any exception leaves startup going on.
        If My.Settings.UpgradeRequired Then
            Try
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            Catch ex As Exception

            End Try
        End If

        ' This method is async so that the startup screen can update.
        Dim lStartupRetVal = Await StartApplicationAsync()
        ' A non-zero result closes the splash first, then ends the process with that code, so no
        ' windows get created.
        If lStartupRetVal <> 0 Then
            MainSplash.Close()
            Shutdown(lStartupRetVal)
            Exit Sub
        End If

        ' Without stored settings, the first screen defaults to 1 and the screen count to 99. The
        ' LayoutManager provides the FirstScreenNumber and NumberScreens used below.
        LayoutManager = New Layouts.LayoutManager(Application.Current.Dispatcher,
                                                  $"{ SharedSettings.MyriadLocalFileDirectory }\Layouts",
                                                  If(PlayoutSettings.Startup.UseFirstScreen = True,
                                                     PlayoutSettings.Startup.FirstScreen,
                                                     1),
                                                  If(PlayoutSettings.Startup.UseNumberOfScreens = True,
                                                     PlayoutSettings.Startup.NumberOfScreens,
                                                     99),
                                                  MyriadDatabase,
                                                  "MyriadPlayout")

        With LayoutManager
            .ForceLayoutName = GetStringSection2(Environment.CommandLine, "/layout", "=", False, " ", True)

            Dim lPrimeWindow = New MainWindow With {.MyriadDatabase = MyriadDatabase}

            ' Screens are sorted by left edge and then top edge, so screen numbers run left to
            ' right. FirstScreenNumber is 1-based, so FirstScreenNumber 2 picks lSorted(1), and
            ' its first secondary window (w = 1) gets lSorted(2).
            Dim lSorted = System.Windows.Forms.Screen.AllScreens.OrderBy(Function(w) w.Bounds.Left).ThenBy(Function(w) w.Bounds.Top).ToList()

            Dim lPrimeScreen = lSorted(.FirstScreenNumber - 1)
            Dim lPrimeScreenSize = lPrimeScreen.WorkingArea

            ' The window is placed in the Normal state so its position and size fill the screen's
            ' working area. It is maximised only after Show.
            lPrimeWindow.WindowState = WindowState.Normal
            lPrimeWindow.Left = lPrimeScreenSize.Left
            lPrimeWindow.Top = lPrimeScreenSize.Top
            lPrimeWindow.Width = lPrimeScreenSize.Width
            lPrimeWindow.Height = lPrimeScreenSize.Height

            AllMainWindows.Add(lPrimeWindow)

            ' The same window becomes the WPF MainWindow and MainPlayoutWindow.
            MainWindow = lPrimeWindow
            MainPlayoutWindow = lPrimeWindow

            For w = 1 To .NumberScreens - 1
                Dim lSecondaryWindow = New SecondaryWindow With {.MyriadDatabase = MyriadDatabase}
                Dim lSecondaryScreen = lSorted(.FirstScreenNumber + w - 1)
                Dim lSecondaryScreenSize = lSecondaryScreen.WorkingArea

                lSecondaryWindow.WindowState = WindowState.Normal
                lSecondaryWindow.Left = lSecondaryScreenSize.Left
                lSecondaryWindow.Top = lSecondaryScreenSize.Top
                lSecondaryWindow.Width = lSecondaryScreenSize.Width
                lSecondaryWindow.Height = lSecondaryScreenSize.Height

                AllMainWindows.Add(lSecondaryWindow)
            Next
        End With

        ' SetupWindow runs on every window before any of them is shown.
        _AllMainWindows.ForEach(Sub(w)

                                    w.SetupWindow()

                                End Sub)

        ' With AutoReset False, the timer elapses once, 30000 ms after Start.
        _AppTimer = New System.Timers.Timer(30000) With {.AutoReset = False}
        _AppTimer.Start()

        For w = 0 To _AllMainWindows.Count - 1
            Dim lWindow = DirectCast(_AllMainWindows(w), Window)

            lWindow.Show()
            lWindow.WindowState = WindowState.Maximized
        Next

        ' A failure to focus the main window is ignored, and startup continues.
        Try
            MainPlayoutWindow.Focus()
        Catch ex As Exception

        End Try

        DesktopAppShared.InitialiseApplicationWideKeyHandler()

        With MainSplash
            .SetCurrentAction(Localisation.My.Resources.GeneralResources.ReadyFullStopText)

            .LoadComplete()
            .Close()
        End With

        ' MainSplash is cleared once the splash is closed.
        MainSplash = Nothing

        ' Startup stations open only when a Myriad database is available.
        If _MyriadDatabase IsNot Nothing Then
            Await OpenStartupStationsAsync(Nothing)
        End If

        ' The listener start is not awaited, so startup moves on while it runs.
        SharedWebServiceHost.StartupListenerAsync(PlayoutSettings.Connections.EngineReference,
                                                  CmdLineSilent)

        Await SetupUpdateHandlerAsync()

        _LicenseManager.StartBackgroundAuthentication()

        AppMetrics.ApplicationStartupFinished()

        If DirectoryDatabase IsNot Nothing Then
            Await _
                DirectoryDatabase.LogApplicationLoadedAsync(My.Application.Info,
                                                            True)
        End If

        PromptForLogin(LoginReasonEnum.Startup,
                       CmdLineSilent)

        ' IsStarting is cleared only after every startup step above, including the login prompt,
        ' has been reached.
        IsStarting = False

        ExitMethod()

    End Sub

End Class

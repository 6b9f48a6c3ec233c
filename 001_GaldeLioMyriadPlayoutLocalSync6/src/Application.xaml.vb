' Runs the startup, periodic housekeeping and shutdown of a WPF application that keeps a local
' sync engine running for one chosen profile. Application_Startup applies the theme and sets up
' debugging. It stops early if another instance is running or disk space is short, shows a splash
' screen, then awaits StartApplicationAsync. That method loads settings, validates the local
' cache, opens the databases and starts the SyncEngine, returning an ExitCodesEnum that becomes
' the process exit code on failure. Everything is shared through SyncAppContext.Current; after the
' main window shows, a self-rearming timer sends statistics and tidies debug files, and
' Application_Exit stops the engine before closing databases and context.
Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.Directory6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6
Imports GaldeLio.Directory6.UI
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadSyncCore6.Ui
Imports System.Timers
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports GaldeLio.MyriadDatabaseCore6.SharedSettings
Imports GaldeLio.MyriadPlayoutLocalSync6.My.Resources
Imports Office2019Palette = Telerik.Windows.Controls.Office2019Palette

Partial Public Class Application

    Public SuppressApplicationMessageBoxes As Boolean = False

    ''' <summary>
    ''' Shared metrics instance; it is initialised in Application_Startup before any event is
    ''' tracked and is also reached from elsewhere as My.Application.AppMetrics.
    ''' </summary>
    Public AppMetrics As New Common6.Metrics(Me, False)

    Private Property MainSplash As Common6.UI.SplashScreen
    ''' <summary>
    ''' Whether the splash window stays above other windows; it is restored after the profile picker
    ''' temporarily clears TopMost so the picker can be seen.
    ''' </summary>
    Private Property SplashIsTopMost As Boolean = True

    Const LOCALSYNC6_RAYGUN_APIKEY As String = "<raygun-api-key>"

    ''' <summary>
    ''' Stays Nothing until the first statistics send, so the timer handler treats Nothing as "first
    ''' run" and otherwise waits until it exceeds STATS_INTERVAL.
    ''' </summary>
    Private _TimeSinceLastStatisticsStopwatch As Stopwatch    'Stopwatch to monitor how long since last sent stats (For startup only)
    ''' <summary>
    ''' UTC date of the last debug cleanup; the default DateTime value means no cleanup has run yet
    ''' in this session.
    ''' </summary>
    Private _LastDebugCleanupDateUtc As DateTime

    ''' <summary>
    ''' Values passed to Shutdown, so each failure path in startup ends the process with a distinct
    ''' exit code; only Ok lets the main window open.
    ''' </summary>
    Enum ExitCodesEnum
        Ok = 0
        NoProfileSelected = 1
        PlayoutSettingsLoadFailed = 11
        SharedSettingsLoadFailed = 13
        LoadMediaEngineFailed = 21
        NoDatabasesFound = 51
        NoDatabaseSelected = 52
        DatabaseOpenFailed = 59
        LocationFailed = 81
        LoginFailed = 91
        NotEnoughDiskSpace = 95
        AlreadyRunning = 99
        NoSettingsConfigured = 100

    End Enum

    ''' <summary>
    ''' Pushes theme-dependent colours into application resources, so it must run after the theme is
    ''' chosen in Application_Startup. Light only overrides the dark background colour; Dark
    ''' replaces window, tab strip and media item colours from the Office2019 palette.
    ''' </summary>
    Public Sub ChangeSkin()
        Select Case TelerikMethods.Current.Theme
            Case TelerikMethods.ThemeEnum.Light
                Dim darkText = Color.FromArgb(255, 64, 64, 64)
                System.Windows.Application.Current.Resources("MainWindowBackgroundDarkColor") = darkText
                System.Windows.Application.Current.Resources("MainWindowBackgroundDarkBrush") = New SolidColorBrush(darkText)
            Case TelerikMethods.ThemeEnum.Dark
                System.Windows.Application.Current.Resources("MainWindowBackgroundDarkColor") = Office2019Palette.Palette.MainBackgroundColor
                System.Windows.Application.Current.Resources("MainWindowBackgroundDarkBrush") = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)
                System.Windows.Application.Current.Resources("MainWindowForegroundColor") = Office2019Palette.Palette.MainForegroundColor
                System.Windows.Application.Current.Resources("MainWindowForegroundBrush") = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)

                Dim tabBackColor = Office2019Palette.Palette.AlternativeBackgroundColor
                Dim tabBackBrush = New SolidColorBrush(tabBackColor)
                System.Windows.Application.Current.Resources("MainWindowTabBackgroundColor") = tabBackColor
                System.Windows.Application.Current.Resources("MainWindowTabBackgroundBrush") = tabBackBrush

                Dim tabForegroundColor = Colors.White
                System.Windows.Application.Current.Resources("MainWindowTabForegroundColor") = tabForegroundColor
                System.Windows.Application.Current.Resources("MainWindowTabForegroundBrush") = New SolidColorBrush(tabForegroundColor)

                'TabStrip
                System.Windows.Application.Current.Resources("TabStripHeaderSelectedColor") = tabBackColor
                System.Windows.Application.Current.Resources("TabStripHeaderSelectedBrush") = tabBackBrush
                System.Windows.Application.Current.Resources("TabStripHeaderFocusBrush") = tabBackBrush

                Dim headerColor = Color.FromArgb(255, 32, 32, 32)
                Dim headerBrush = New SolidColorBrush(headerColor)
                System.Windows.Application.Current.Resources("TabStripHeaderColor") = tabBackColor
                System.Windows.Application.Current.Resources("TabStripHeaderBrush") = headerBrush

                Dim tabStripTextColor = Color.FromArgb(255, 255, 255, 255)
                System.Windows.Application.Current.Resources("TabStripTextColor") = tabStripTextColor
                System.Windows.Application.Current.Resources("TabStripTextBrush") = New SolidColorBrush(tabStripTextColor)

                Dim keyboardFocusBrush = New SolidColorBrush(Office2019Palette.Palette.AccentBackgroundColor)
                System.Windows.Application.Current.Resources("TabStripKeyboardFocusBrush") = keyboardFocusBrush

                MediaItem.DefaultBackColor = Office2019Palette.Palette.AlternativeBackgroundColor
                MediaItem.DefaultTextColor = Office2019Palette.Palette.MainForegroundColor
        End Select
        ' Runs for either theme, so in Light mode the log items copy whatever MediaItem defaults
        ' already hold, while in Dark mode they pick up the palette values set just above.
        LogItemViewModel.DefaultBackColor = MediaItem.DefaultBackColor
        LogItemViewModel.DefaultTextColor = MediaItem.DefaultTextColor
    End Sub

    ''' <summary>
    ''' Registered only when debugging is enabled; TryCast yields Nothing when the thrown object is
    ''' not an Exception, and that Nothing is passed on as is.
    ''' </summary>
    Public Shared Sub AppDomainUnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        BRDebug.AppendException(TryCast(e.ExceptionObject, Exception))
    End Sub

    ''' <summary>
    ''' Handles database log actions: for playout-system "application started" and "configured"
    ''' events it appends the product name to the notes, then forwards every non-null item to the
    ''' directory.
    ''' </summary>
    Private Sub OnLogActionEvent(sender As MyriadDatabase, logItem As EventItem)
        If logItem IsNot Nothing Then
            If logItem.ApplicationAreaId = Directory6.EventTemplates.CommonApplicationAreaEnum.PlayoutSystem Then
                If logItem.EventId = Directory6.EventTemplates.CommonActivityEventIdEnum.ApplicationStarted OrElse logItem.EventId = Directory6.EventTemplates.CommonActivityEventIdEnum.PlayoutSystem_Configured Then
                    ' Adds a separating space only when one is not already there, so "Started"
                    ' becomes "Started <product>" and "Started " gets no double space.
                    If Not logItem.Notes.EndsWith(" ") Then
                        logItem.Notes = logItem.Notes + " "
                    End If
                    logItem.Notes = logItem.Notes + My.Application.Info.ProductName
                End If
            End If

            'Send to Directory
            AddEventToDirectoryAsync(logItem)
        End If
    End Sub

    ''' <summary>
    ''' One-shot timer; AutoReset is False and the Elapsed handler restarts it at the end, so ticks
    ''' never overlap and each starts 30 seconds after the previous one finished.
    ''' </summary>
    Private WithEvents _AppTimer As System.Timers.Timer

    Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)
    ''' <summary>
    ''' Guards against re-entry, since a second call while a send is in progress returns without
    ''' doing anything.
    ''' </summary>
    Private _SendStatsInProgress As Boolean = False
    ''' <summary>
    ''' Builds two telemetry events from copies of sharedProps: "App.Statistics" with sync-group and
    ''' provider counts when a provider exists, and "App.Settings" with the shared settings. It then
    ''' restarts the stopwatch so the next send waits a full interval.
    ''' </summary>
    Private Sub SendApplicationMetricsStatistics(sharedProps As Dictionary(Of String, String))
        If Not _SendStatsInProgress Then
            BRDebug.EnterMethod()
            _SendStatsInProgress = True

            ' The stopwatch is paused during the send and restarted at the end, so the interval
            ' counts from the end of the last send.
            If Me._TimeSinceLastStatisticsStopwatch IsNot Nothing Then Me._TimeSinceLastStatisticsStopwatch.Stop()

            'Mine architecture and send metrics
            If SyncAppContext.Current.SyncEngine.SyncProvider IsNot Nothing Then
                ' Each event gets its own copy, so keys added here do not leak into the settings
                ' event built below.
                Dim syncProps = New Dictionary(Of String, String)(sharedProps)

                Dim syncGroups = SyncAppContext.Current.SyncEngine.SyncProvider.Settings.MediaSyncItems
                syncProps("SyncGroupCount") = syncGroups.Count
                'Count syncItems by type
                Dim groupedCount = From g In syncGroups Group By sType = g.SyncItemType Into Group Select sourceType = sType, sourceCount = Group.Count()
                For Each grp In groupedCount
                    ' Add throws on a duplicate key, but grouping makes each type appear once and
                    ' the prefix keeps these keys apart from "reason" and "syncedItemCount".
                    syncProps.Add(String.Format("SyncItemTypeCount.{0}", grp.sourceType.ToString), grp.sourceCount)
                Next

                'Add syncProvider stats
                Dim syncProvider = SyncAppContext.Current.SyncEngine.SyncProvider
                Select Case SyncAppContext.Current.SyncEngine.SyncProvider.ProviderType
                    Case SyncProvidersEnum.LocalFiles
                        If SyncAppContext.Current.SyncEngine.SyncDatabase IsNot Nothing Then syncProps.Add("MediaItems.Count", SyncAppContext.Current.SyncEngine.SyncDatabase.GetMediaItemRowCount)
                        syncProps("downloadCount") = syncProvider.DownloadCount
                        syncProps("localDeletionCount") = syncProvider.LocalDeletionCount
                    Case Else
                End Select
                'Reset counts
                syncProvider.DownloadCount = 0
                syncProvider.LocalDeletionCount = 0

                AppMetrics.TrackEvent("App.Statistics", syncProps, Nothing)
            End If
            'Mine and send Settings
            Dim settingsProps = New Dictionary(Of String, String)(sharedProps)
            SyncAppContext.Current.SharedSettings.FillMetricsStatistics(settingsProps)
            AppMetrics.TrackEvent("App.Settings", settingsProps, Nothing)


            If Me._TimeSinceLastStatisticsStopwatch Is Nothing Then
                Me._TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew
            Else
                Me._TimeSinceLastStatisticsStopwatch.Restart()
            End If

            _SendStatsInProgress = False
            BRDebug.ExitMethod()
        End If
    End Sub

    ''' <summary>
    ''' Startup method and window. Create main window and display to user, and initialise the sync engine.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Command-line switches are found by case-insensitive substring search anywhere in the
        ' command line, not by parsing individual arguments.
        SyncAppContext.Current.CommandLineSilent = Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0
        SyncAppContext.Current.ApplicationInfo = My.Application.Info
        SyncAppContext.Current.CommandLineArgs = Environment.GetCommandLineArgs
        SyncAppContext.Current.Dispatcher = Dispatcher

        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "<xceed-license-key>"

#If DEBUG Then
        'Needed to get splashScreen TopMost for testing
        SplashIsTopMost = False
#End If
        'Default to dark-mode
        Dim defaultDark As Boolean = True
        ' The "ask" switches are tested first because "/darkmode" and "/lightmode" are substrings
        ' of them and would otherwise match too; with either ask switch the user's Yes/No answer
        ' decides.
        If Environment.CommandLine.IndexOf("/darkmodeask", StringComparison.InvariantCultureIgnoreCase) >= 0 Or Environment.CommandLine.IndexOf("/lightmodeask", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            'Asking what mode to show
            If MessageBox.Show(
                    String.Format(DatabaseResources.DoYouWantToRunMyriadValueInDarkModePromptText,
                                  SyncAppContext.Current.AppName), GetApplicationTitle,
                    MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                defaultDark = True
            Else
                defaultDark = False
            End If
        ElseIf Environment.CommandLine.IndexOf("/darkmode", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            defaultDark = True
        ElseIf Environment.CommandLine.IndexOf("/lightmode", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            defaultDark = False
        End If
        ' Only the dark theme is applied explicitly; when dark is not wanted, the theme is left as
        ' already configured, and ChangeSkin then reads whichever theme is current.
        If defaultDark Then
            TelerikMethods.SetTheme(TelerikMethods.ThemeEnum.Dark, My.Application.Resources.MergedDictionaries)
        End If
        ChangeSkin()

        BRDebug.InitDebug(Environment.GetCommandLineArgs.ToList)
        BRDebug.EnterMethod()

        ' The handler is added only with debugging on, matching the conditional removal in
        ' Application_Exit.
        If BRDebug.DebugEnabled Then
            'Record UnhandledExceptions in AppDomain
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomainUnhandledExceptionHandler
        End If

        ' Init debug for all BRLib6 modules
        GaldeLio.Common6.CommonShared.SetDebugMode(BRDebug.SharedConfig)
        GaldeLio.Common6.UI.CommonUIShared.SetDebugMode(BRDebug.SharedConfig)
        GaldeLio.Directory6.UI.DirectoryUIShared.SetDebugMode(BRDebug.SharedConfig)
        GaldeLio.MyriadMediaEngineCore6.UI.MediaEngCoreUIShared.SetDebugMode(BRDebug.SharedConfig)
        GaldeLio.MyriadDatabaseCore6.UI.DbCoreUIShared.SetDebugMode(BRDebug.SharedConfig)
        GaldeLio.MyriadPlayoutCore6.UI.PlayoutCoreUIShared.SetDebugMode(BRDebug.SharedConfig)
        GaldeLio.MyriadSyncCore6.SyncCoreShared.SetDebugMode(BRDebug.SharedConfig)
        GaldeLio.MyriadSyncCore6.UI.SyncCoreUiShared.SetDebugMode(BRDebug.SharedConfig)

#Region "Check not Already running"
        ' When another instance is found, startup ends with the AlreadyRunning code before any
        ' telemetry, splash or settings work is done.
        If IsApplicationAlreadyRunning(False) Then
            Shutdown(ExitCodesEnum.AlreadyRunning)
            BRDebug.ExitMethod(ExitCodesEnum.AlreadyRunning.ToString)
            Exit Sub
        End If
#End Region

        'Check there's sufficient free space to run safely
        If Not CheckAvailableSystemDiskSpace(512 * 1024 * 1024, SyncAppContext.Current.CommandLineSilent) Then
            Shutdown(ExitCodesEnum.NotEnoughDiskSpace)
            BRDebug.ExitMethod(ExitCodesEnum.NotEnoughDiskSpace.ToString)
            Exit Sub
        End If

#Region "App monitoring and telemetry"
        'Track and report application events
        Me.AppMetrics.InitializeApplication(New Metrics.InitMetricsParams("InstrumentationKey=<instrumentation-key>;IngestionEndpoint=https://northeurope-2.in.applicationinsights.azure.com/;LiveEndpoint=https://northeurope.livediagnostics.monitor.azure.com/", LOCALSYNC6_RAYGUN_APIKEY, True), "PlayoutLocalSync")
        Metrics.SetRaygunUserId(My.Computer.Name)
#End Region

#Region "Show SplashScreen"
        Dim splashInfo = Common6.UI.SplashScreen.SplashInfoClass.GetFromVbAssembly(Me.Info)
        splashInfo.ProductColorHigh = Colors.ForestGreen
        splashInfo.ProductColorLow = Colors.Green
        splashInfo.ProduceHeadline = "Myriad 6"
        splashInfo.ProductSubTitle = "Playout Local Sync"
        splashInfo.ProductName = "Playout Local Sync"
        splashInfo.UnderlayLogoImage = DirectCast(My.Application.FindResource("MyriadGreenEmpty900Image"), BitmapImage)
        MainSplash = New Common6.UI.SplashScreen(splashInfo)
        ' This overrides the value set in the DEBUG block, so the splash is not kept above other
        ' windows in any build.
        SplashIsTopMost = False
        MainSplash.ShowModernMyriadSplash()
        MainSplash.TopMost = SplashIsTopMost
        ' Blocks until the splash has faded in, so the status messages set during
        ' StartApplicationAsync are visible.
        MainSplash.Dialog.WaitForFadeInToComplete()
#End Region

        ' All loading happens in StartApplicationAsync; any code other than Ok closes the splash
        ' and shuts down with that code, so the main window is never created.
        Dim exitCode As ExitCodesEnum = Await StartApplicationAsync()


        If exitCode <> ExitCodesEnum.Ok Then
            'Failed
            MainSplash.Close()
            Shutdown(exitCode)
            BRDebug.ExitMethod(exitCode.ToString)
            Exit Sub
        End If

        'Start main window
        MainWindow = New MainWindow(SyncAppContext.Current)

        'Minimised Play
        If SyncAppContext.Current.SyncEngine.Settings.StartMinimised OrElse Environment.CommandLine.IndexOf("/minimised", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            MainWindow.WindowState = System.Windows.WindowState.Minimized
        End If

        MainWindow.Show()

        'All loaded fine
        With MainSplash
            .SetCurrentAction(GeneralResources.ReadyFullStopText)
            .LoadComplete()
        End With
        ' The reference is cleared after LoadComplete so no later code tries to update a splash
        ' that has finished.
        MainSplash = Nothing

        My.Application.AppMetrics.ApplicationStartupFinished()

        'Start Stats and monitoring
        _AppTimer = New Timers.Timer(30000)
        _AppTimer.AutoReset = False
        _AppTimer.Start()

        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Loads everything the sync engine needs, in dependency order: settings upgrade, profile,
    ''' local files directory, sync settings, shared settings, local cache checks, local database,
    ''' database name, Myriad database, location registration, sync database, provider settings,
    ''' then engine start. The first failure returns its exit code without starting the engine.
    ''' </summary>
    Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)
        BRDebug.EnterMethod()
        'Ensure we have a settings upgrade
        If My.Settings.UpgradeRequired Then
            Try
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
            Catch ex As Exception
                BRDebug.Append(String.Format("Failed to upgrade settings: {0}", ex.Message))
            End Try
        End If

        'Load profile name
        MainSplash.SetCurrentAction(GeneralResources.SelectingProfileEllipsisText)
        ' A "/Profile=<name>" value on the command line takes precedence; only when it is empty
        ' does the single/multi-profile logic below decide.
        Dim profileName = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        If profileName = "" Then

            If Not Profiles.IsMultiProfilesEnabled Then
                'Single profile (non-Enterprise version) - always use Profile1
                profileName = "Profile1"
            Else

                'Multiple Profile Selection Enabled (Enterprise version)
                Dim selParams = New SelectProfileParams()

                selParams.SelectedProfileName = My.Settings.LastProfile
                MainSplash.TopMost = False
                ' An empty result means the user cancelled, which ends startup with
                ' NoProfileSelected; otherwise the chosen name is read back from selParams.
                profileName = SelectProfileWindow.Show(MainSplash.Dialog, ProfileDescription.LocationTypeFlags.All, Nothing, selParams)

                If profileName = "" Then
                    'User has cancelled... exit
                    BRDebug.ExitMethod("No profile selected")
                    Return ExitCodesEnum.NoProfileSelected
                End If
                'Update the profileName (was input byRef)
                profileName = selParams.SelectedProfileName

                ' TopMost is restored only on this success path, because the cancel path returns
                ' straight away.
                MainSplash.TopMost = SplashIsTopMost
            End If
        End If

        'Store the selected profile globally for future reference, and note as last-selected
        SyncAppContext.Current.ProfileName = profileName
        ' The case-insensitive comparison avoids rewriting settings when only the letter case
        ' differs, for example "profile1" vs "Profile1".
        If Not String.Equals(My.Settings.LastProfile, profileName, StringComparison.InvariantCultureIgnoreCase) Then
            My.Settings.LastProfile = profileName
            My.Settings.Save()
        End If

        'Setup LocalMyriadAppData for selected profile
        If Not SharedMethods.CreateDirectory(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Version6), SyncAppContext.Current.CommandLineSilent) Then
            BRDebug.ExitMethod("No profile selected")
            Return ExitCodesEnum.NoProfileSelected
        End If

        Dim engine = New SyncEngine(True)
        SyncAppContext.Current.SyncEngine = engine

        'Load the LocalSyncSettings
        Dim ss = New LocalSyncSettings
        ' On a failed load the engine's SyncProvider stays unset, which later makes startup show
        ' LocalSyncSettingsWindow; the settings object is assigned to the engine in either case.
        If Await ss.LoadProfileAsync(profileName, False, SyncAppContext.Current.CommandLineSilent) Then
            'Ok, we've loaded this ok
            engine.SyncProvider = ss.SyncProvider
        End If

        engine.Settings = ss

        'Load the SharedSettings
        MainSplash.SetCurrentAction(DatabaseResources.LoadingSharedSettingsEllipsisText)
        Dim profileSettings = New SharedSettings
        ' Silent runs suppress all load-time reporting; interactive runs report everything.
        Dim res = profileSettings.LoadProfile(profileName, False, If(SyncAppContext.Current.CommandLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))
        ' A profile with no shared settings ends startup here with NoSettingsConfigured, before
        ' the settings are stored in the context.
        If res = LoadSettingsResultEnum.NoSettingsFound Then
            'No settings found
            Return ExitCodesEnum.NoSettingsConfigured
        End If
        SyncAppContext.Current.SharedSettings = profileSettings
        Select Case res
            Case LoadSettingsResultEnum.NoSettingsFound
                MessageBox.Show(SyncResources.FileLocationsNotSetNeedToConfigureTheseUsingMyriadPlayoutBeforeSyncCanStartText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                BRDebug.Append("SharedSettings.LoadProfile failed: no settings found")
                Return ExitCodesEnum.SharedSettingsLoadFailed
            ' A location error only warns and logs; startup continues with the settings that were
            ' loaded.
            Case LoadSettingsResultEnum.LocationError
                MessageBox.Show(String.Format(SyncResources.ServerInFileLocationsSettingsCouldNotBeAccessedFurtherAttemptsWillContinueWhileValueIsRunningText, My.Application.Info.ProductName), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                BRDebug.Append("SharedSettings.LoadProfile failed: location error")
                'Ignore these fails at startup
        End Select

        'Sync needs to ensure that we have all file locations configured as expected
        With profileSettings.FileLocations
            'Validate local cache
            If Not .IsLocalCacheEnabled OrElse String.IsNullOrWhiteSpace(profileSettings.FileLocations.LocalCache) Then
                MessageBox.Show(String.Format(SyncResources.LocalCacheNeedsToBeConfiguredInMyriadPlayoutsAppSettingsWindowCannotContinueText, Environment.NewLine, My.Application.Info.Title), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return ExitCodesEnum.LocationFailed
            End If
            ' The path must be a subfolder on a drive letter: "D:\Cache" passes, while "D:\"
            ' (length 3) and "\\server\share" (no ":\" at positions 1-2) are rejected.
            If .LocalCache.Length <= 3 OrElse .LocalCache.Substring(1, 2) <> ":\" Then
                MessageBox.Show(DatabaseResources.LocalCacheDataLocationMustBeSubfolderOnLocalDriveText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return ExitCodesEnum.LocationFailed
            End If

        End With

        'Verify Local Cache Exists
        Dim RedirectedAppData As New SharedSettings.FileLocationsClass() With {.ProfileName = profileSettings.ProfileName}
        If profileSettings.FileLocations.LocalCache IsNot Nothing Then
            ' Takes the first character of the cache path as the drive letter, so "D:\Cache" gives
            ' "D"; PadLeft(1) guarantees at least one character for Substring.
            Dim driveLetter = profileSettings.FileLocations.LocalCache.PadLeft(1).Substring(0, 1)
            Try
                ' IsReady is False for a drive that exists but cannot be read right now; an
                ' invalid drive letter throws instead, and that is reported below.
                If Not (New System.IO.DriveInfo(driveLetter)).IsReady Then
                    MessageBox.Show(String.Format(SyncResources.LocalCacheLocationIsSetToValueButDriveNotReadyCannotContinueText, profileSettings.FileLocations.LocalCache, driveLetter.ToUpper, Environment.NewLine, My.Application.Info.Title), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return ExitCodesEnum.LocationFailed
                End If
            Catch ex As Exception
                ReportError(String.Format(PlayoutStringResources.CheckingTheLocalCacheLocationValueText, profileSettings.FileLocations.LocalCache), ex, False)
                Return ExitCodesEnum.LocationFailed
            End Try

            ' With LocalCache "D:\Cache" and profile "Profile1", Data becomes "D:\Cache\Profile1".
            RedirectedAppData.Data = IO.Path.Combine(profileSettings.FileLocations.LocalCache, profileName)
            ' ValidateDirectories(True) must report CacheDirectoryReady; any other status ends
            ' startup, because the local database below depends on this folder.
            If RedirectedAppData.ValidateDirectories(True) <> SharedSettings.FileLocationsClass.LocationStatusEnum.CacheDirectoryReady Then
                MessageBox.Show(String.Format(SyncResources.LocalCacheLocationIsSetToValueButCouldNotBeInitialisedCannotContinueText, profileSettings.FileLocations.LocalCache, Environment.NewLine, My.Application.Info.Title), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return ExitCodesEnum.LocationFailed
            End If
        End If

        'Need to open the new DB before we can access settings in it
        engine.LocalMyriadDatabase = New MyriadDatabase(Nothing, RedirectedAppData, SyncAppContext.Current.DirectoryDatabase) With {.Media = New MyriadMedia}

        'Load the MyriadDatabase
        MainSplash.SetCurrentAction(DatabaseResources.CheckingForDatabaseEllipsisText)
        'Load PlayoutSettings
        Dim ps = New PlayoutSettingsCore
        ps.LoadProfile(profileName, False)
        ' The database name comes from the playout settings' initial database; only when that is
        ' blank does the user get a picker, listing databases reached through the shared SQL
        ' connection string.
        Dim database As String = ps.Startup.InitialDatabase
        If String.IsNullOrWhiteSpace(database) Then
            Dim gs = New SelectDatabaseParams()
            gs.SelectedDatabase = ps.Startup.InitialDatabase
            gs.AllowEditing = True
            database = SelectDatabaseWindow.Show(Nothing, profileSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.All, "Select database", gs)
            ' An empty selection means no database was chosen, which ends startup with
            ' NoDatabaseSelected after a warning.
            If database = "" Then
                MessageBox.Show(String.Format(PlayoutStringResources.ValueCannotStartWithoutMyriadDatabaseConfigureUsingMyriadPlayoutBeforeCanStartText, My.Application.Info.ProductName), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return ExitCodesEnum.NoDatabaseSelected
            End If
        End If

        With profileSettings
            MainSplash.SetCurrentAction(String.Format(DatabaseResources.ConnectingToDatabaseValueEllipsisText, database))
            Dim myriadDb = New MyriadDatabase(Nothing, profileSettings.FileLocations, SyncAppContext.Current.DirectoryDatabase)

            MainSplash.SetCurrentAction(String.Format(DatabaseResources.OpeningDatabaseValueEllipsisText, database))
            'SharedSettings loaded, therefore can now open DB

            If Not Await myriadDb.OpenDatabaseAsync(database, .FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, SyncAppContext.Current.CommandLineSilent)) Then
                BRDebug.ExitMethod("Failed to Open the Myriad Database")
                Return ExitCodesEnum.DatabaseOpenFailed
            End If

            ' The engine gets the database only after a successful open, so the engine never holds
            ' an unopened Myriad database.
            engine.MyriadDatabase = myriadDb

            SyncAppContext.Current.PlayoutSettings = ps

            'Get Location info for this computer
            If engine.MyriadDatabase IsNot Nothing Then
                MainSplash.SetCurrentAction(GeneralResources.GettingRegisteringLocationIdEllipsisText)
                ' Registers this machine as a Sync location and reports the application's version
                ' along with it.
                Dim rlp = New RegisterLocationParams(System.Environment.MachineName, LocationInfo.SoftwareTypeEnum.Sync, GetApplicationInformationalVersion(True), Nothing, Nothing)
                Dim reg = Await myriadDb.RegisterLocationAsync(rlp)
                ' A failed registration is only logged and startup continues; on success the
                ' returned ID is set on both the database and the shared settings.
                If reg.FailOrExceptionMessage <> "" Then
                    BRDebug.Append("Failed to get a Location ID from the Myriad Database: " + reg.ToString)
                Else
                    myriadDb.LocationId = reg.Result
                    .LocationId = reg.Result
                End If
            End If

            engine.SyncDatabase = New SyncDatabase
            ' The sync database is a SQLite file kept in the profile's local directory, separate
            ' from the Myriad database.
            engine.SyncDatabase.Filename = IO.Path.Combine(Profiles.GetLocalProfileDirectory(SyncAppContext.Current.ProfileName, ""), "MyriadLocalSync.sqlite")
            Try
                'Also validates the DB
                engine.SyncDatabase.ValidateDatabase()
            Catch ex As Exception
                ReportError(SyncResources.OpeningTheLocalSyncDatabaseErrorText, ex, False)
                Return ExitCodesEnum.DatabaseOpenFailed
            End Try

            'Get SyncProvider settings
            If engine.Settings.SyncProvider Is Nothing Then
                Dim lsw = New LocalSyncSettingsWindow With {.Settings = engine.Settings, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
                If lsw.ShowDialog = True Then
                    ' A confirmed dialog creates a LocalCacheProvider from the dialog's settings
                    ' and saves it to the profile, so the next start loads it without asking.
                    engine.SyncProvider = New LocalCacheProvider(SyncAppContext.Current) With {.Settings = lsw.ProviderSettings}
                    engine.Settings.SyncProvider = engine.SyncProvider
                    Await engine.Settings.SaveProfileAsync()
                Else
                    Return ExitCodesEnum.NoSettingsConfigured
                End If
            End If

            ' Logs go under the profile's local files directory, in
            ' "\Logs\MyriadPlayoutLocalSync6".
            SyncAppContext.Current.LoggingBasePath = GetLocalFilesDirectory(profileName) + "\Logs\MyriadPlayoutLocalSync6"

            'Load and start any LocalSync settings
            engine.Startup(False)
            engine.StartupListener(False)
        End With

        BRDebug.ExitMethod()
        Return ExitCodesEnum.Ok
    End Function

    ''' <summary>
    ''' Shuts down in the reverse order of startup: the listener and engine stop first, then the
    ''' Myriad and local databases close, the closing message is logged, and the context is closed
    ''' last.
    ''' </summary>
    Private Async Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        BRDebug.EnterMethod()

        ' The null-conditional checks allow exit after a failed startup, when no engine may have
        ' been created.
        If SyncAppContext.Current?.SyncEngine IsNot Nothing Then
            SyncAppContext.Current.SyncEngine?.ShutdownListener()
            Await SyncAppContext.Current.SyncEngine.ShutdownAsync()
        End If

        If SyncAppContext.Current.SyncEngine?.MyriadDatabase IsNot Nothing Then
            ' The log handler is detached before the database closes, so no further log actions
            ' are forwarded to the directory.
            RemoveHandler SyncAppContext.Current.SyncEngine.MyriadDatabase.LogActionEvent, AddressOf OnLogActionEvent
            SyncAppContext.Current.SyncEngine.MyriadDatabase.CloseDatabase()
        End If
        SyncAppContext.Current.SyncEngine?.LocalMyriadDatabase?.CloseDatabase()

        If BRDebug.DebugEnabled Then
            RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomainUnhandledExceptionHandler
        End If

        'Log Closed
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.App, "", GeneralResources.ClosedFinalTidyupCompleteText)
        Await SyncAppContext.Current.CloseContextAsync()
        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Tags the event with the signed-in directory user when it has no contact (reference 0) and a
    ''' user is known, then writes it; without a directory database the event is dropped.
    ''' </summary>
    Public Async Sub AddEventToDirectoryAsync(eventItem As EventItem)
        If SyncAppContext.Current.DirectoryDatabase IsNot Nothing Then
            If eventItem.ContactReference = 0 And SyncAppContext.Current.DirectoryDatabase.CurrentUser IsNot Nothing Then eventItem.ContactReference = SyncAppContext.Current.DirectoryDatabase.CurrentUser.Reference

            Await SyncAppContext.Current.DirectoryDatabase.AddEventAsync(eventItem)
        End If
    End Sub


    ''' <summary>
    ''' Each tick sends statistics on the first run and then whenever more than STATS_INTERVAL has
    ''' passed, runs the daily debug cleanup, and finally re-arms the timer.
    ''' </summary>
    Private Async Sub _AppTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _AppTimer.Elapsed
        BRDebug.EnterMethod()

        If _TimeSinceLastStatisticsStopwatch Is Nothing OrElse _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL Then
            ' The stopwatch is still Nothing only before the first send, so "reason" is "firstRun"
            ' once and "periodic" after that.
            Dim isFirstRun = _TimeSinceLastStatisticsStopwatch Is Nothing

            Dim sharedProps = New Dictionary(Of String, String)
            sharedProps.Add("reason", If(isFirstRun, "firstRun", "periodic"))

            ' Awaited before the statistics are sent, so the provider's item count is included in
            ' both telemetry events.
            sharedProps.Add("syncedItemCount", Await SyncAppContext.Current.SyncEngine.SyncProvider.GetSyncItemCountAsync)

            SendApplicationMetricsStatistics(sharedProps)
        End If

        'Crude cleanup of old debug files:
        If BRDebug.DebugEnabled And (_LastDebugCleanupDateUtc = Nothing Or DateTime.UtcNow.Date > _LastDebugCleanupDateUtc) Then
            ' Cleanup only starts after minute 8 of the hour; on a tick before that, the date is
            ' not recorded, so a later tick tries again.
            If DateTime.UtcNow.Minute > 8 Then
                _LastDebugCleanupDateUtc = DateTime.UtcNow.Date
                BRDebug.CleanupAsync()
            End If
        End If

        ' Re-armed only after the awaited work above finishes, so a slow statistics send delays
        ' the next tick rather than overlapping it.
        _AppTimer.Start()

        BRDebug.ExitMethod()
    End Sub

End Class

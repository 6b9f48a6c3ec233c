' Starts a desktop utility that imports data from another playout system into a database, and
' tidies up when it exits. Startup runs in a fixed order: settings, debug and metrics setup, a
' single-instance check and the splash screen. StartApplicationAsync then picks the profile, loads
' shared settings and opens the database. Next the source system and its data source are chosen,
' and the main window is shown. The SharedSettings, MyriadDatabase and StationId properties hold
' state shared across the app. Application_Exit saves user settings and closes the main window and
' the database.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI

Class Application
    ''' <summary>
    ''' Set from the /silent switch in StartApplicationAsync, so it is only meaningful after that
    ''' call; later prompts and imports read it to suppress interactive reporting.
    ''' </summary>
    Public CmdLineSilent As Boolean = False
    ''' <summary>
    ''' Created with the application object but only configured in Application_Startup through
    ''' InitializeApplication.
    ''' </summary>
    Public AppMetrics As New Metrics(Me, False)
    Private _SharedSettings As SharedSettings

    Property SharedSettings As SharedSettings
        Get
            Return Me._SharedSettings
        End Get
        Set(ByVal value As SharedSettings)
            Me._SharedSettings = value
        End Set
    End Property

    Private _MyriadDatabase As MyriadDatabase

    Property MyriadDatabase As MyriadDatabase
        Get
            Return Me._MyriadDatabase
        End Get
        Set(ByVal value As MyriadDatabase)
            Me._MyriadDatabase = value
        End Set
    End Property

    Private _StationId As Integer

    Property StationId As Integer
        Get
            Return Me._StationId
        End Get
        Set(ByVal value As Integer)
            Me._StationId = value
        End Set
    End Property


    ''' <summary>
    ''' Runs on every shutdown path, including early Shutdown calls with non-zero exit codes. That
    ''' is why each step checks for Nothing before using the window or database.
    ''' </summary>
    Private Sub Application_Exit(ByVal sender As Object, ByVal e As ExitEventArgs) Handles Me.Exit
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", "Closing")

        ' A failure to save user settings is swallowed so the rest of the tidy-up (closing the
        ' window and database) still runs.
        Try
            My.Settings.Save()
        Catch ex As Exception

        End Try

        If Not (Me.MainWindow Is Nothing) Then
            Me.MainWindow.Close()
        End If

        ' Clearing the property after closing means a second exit pass cannot close the same
        ' database twice.
        If Not (Me.MyriadDatabase Is Nothing) Then
            Me.MyriadDatabase.CloseDatabase()
            Me.MyriadDatabase = Nothing
        End If

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", "Closed - Final tidyup complete.")
    End Sub

    ''' <summary>
    ''' Used by StartApplicationAsync to show progress, so it must be created before that call; it
    ''' is set to Nothing once loading completes.
    ''' </summary>
    Public MainSplash As GaldeLio.Common6.UI.SplashScreen
    ''' <summary>
    ''' Restored into MainSplash.TopMost after each dialog that temporarily lowers the splash.
    ''' Startup sets it to False before the splash is shown, so the restores also leave it False.
    ''' </summary>
    Public SplashIsTopMost As Boolean = True

    ''' <summary>
    ''' Overwritten by the command-line switches in Application_Startup; otherwise
    ''' SelectSystemWindow is shown.
    ''' </summary>
    Public SelectedSourceSystem As SourceSystemEnum = SourceSystemEnum.Myriad4

    ''' <summary>
    ''' Both defaults are replaced together when /SqlServerOverride is given on the command line.
    ''' </summary>
    Friend DefaultSqlServer = "localhost\SQLEXPRESS"
    Friend DefaultP1SqlServer = "localhost\P1SQLEXPRESS"

    Private Const UPGRADEUTILITY_RAYGUN_APIKEY As String = "<raygun-api-key>"

    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        ' Add this as first line of application start.
        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "<xceed-license-key>"

        ' Applied to the merged resource dictionaries before any window is created, so every later
        ' window picks up the theme.
        TelerikMethods.SetTheme(GaldeLio.Common6.UI.TelerikMethods.ThemeEnum.MyriadGreen, Me.Resources.MergedDictionaries)

        ' Carries user settings forward from a previous install once; the flag is cleared and
        ' saved so the upgrade does not repeat on the next start. A save failure is ignored.
        If My.Settings.UpgradeRequired Then
            My.Settings.Upgrade()
            My.Settings.UpgradeRequired = False
            Try
                My.Settings.Save()
            Catch ex As Exception
            End Try
        End If
        InitDebug(Environment.GetCommandLineArgs().ToList)

        EnterMethod()

        Append("Setting library debug modes",,)
        Append("Setting library debug modes",,)

        ' Every library receives the same debug configuration initialised from the command-line
        ' arguments just above.
        CommonShared.SetDebugMode(___BRDebug.SharedConfig)
        CommonUIShared.SetDebugMode(___BRDebug.SharedConfig)
        DirectoryShared.SetDebugMode(___BRDebug.SharedConfig)
        MediaEngCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
        DbCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)

        ' A second running instance exits with code 99 before metrics, splash or database work
        ' starts.
        If General.IsApplicationAlreadyRunning(False) Then
            Me.Shutdown(99)
            Return
        End If

        Append("Initialising Statistics")

        ' Configures telemetry with its connection string and the error-reporting key, tagging
        ' events with the app name; the user id is then set to the machine name.
        Me.AppMetrics.InitializeApplication(
            New Common6.Metrics.InitMetricsParams(
            "InstrumentationKey=<instrumentation-key>;IngestionEndpoint=https://northeurope-2.in.applicationinsights.azure.com/;LiveEndpoint=https://northeurope.livediagnostics.monitor.azure.com/",
            UPGRADEUTILITY_RAYGUN_APIKEY,
            True),
            "UpgradeUtility")
        Metrics.SetRaygunUserId(My.Computer.Name)

        Dim splashInfo = Common6.UI.SplashScreen.SplashInfoClass.GetFromVbAssembly(Me.Info)
        splashInfo.ProductColorHigh = Colors.ForestGreen
        splashInfo.ProductColorLow = Colors.Green
        splashInfo.ProduceHeadline = "Myriad 6"
        splashInfo.ProductSubTitle = "Upgrade Utility"
        splashInfo.ProductName = "Upgrade Utility"
        ' FindResource throws if the named image resource is missing from the application
        ' resources.
        splashInfo.UnderlayLogoImage = Me.FindResource("MyriadGreenEmpty900Image")

        MainSplash = New Common6.UI.SplashScreen(splashInfo)
        Me.SplashIsTopMost = False

        MainSplash.ShowModernMyriadSplash()

        MainSplash.TopMost = Me.SplashIsTopMost

        ' Waiting for the fade-in keeps the profile and database dialogs from appearing while the
        ' splash is still animating.
        MainSplash.Dialog.WaitForFadeInToComplete()

        ' Any non-zero code from StartApplicationAsync (cancelled profile, missing database, wrong
        ' playout mode, and so on) becomes the process exit code.
        Dim exCode As ExitCodesEnum = Await StartApplicationAsync()
        If exCode <> 0 Then
            MainSplash.Close()
            Me.Shutdown(exCode)
            Exit Sub
        End If

        ' An empty result leaves both default server names unchanged; any non-empty value replaces
        ' both.
        Dim defltSqlSvr As String = GetStringSection2(Environment.CommandLine, "/SqlServerOverride", "=", False, " ", True)
        If defltSqlSvr > "" Then
            Me.DefaultP1SqlServer = defltSqlSvr
            Me.DefaultSqlServer = defltSqlSvr
        End If

        ' Switches are tested in this order, so the first match wins; the search is a substring
        ' test over the whole command line and ignores case. With no recognised switch the user
        ' picks a system in a dialog, and cancelling that dialog exits with code 101.
        If Environment.CommandLine.IndexOf("/ImportAudioWall", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Me.SelectedSourceSystem = SourceSystemEnum.Myriad4
        ElseIf Environment.CommandLine.IndexOf("/Import42Net", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Me.SelectedSourceSystem = SourceSystemEnum.FortyTwoNet
        ElseIf Environment.CommandLine.IndexOf("/ImportPlayoutONE", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Me.SelectedSourceSystem = SourceSystemEnum.PlayoutONE
        ElseIf Environment.CommandLine.IndexOf("/ImportEncoDAD", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Me.SelectedSourceSystem = SourceSystemEnum.EncoDAD
        ElseIf Environment.CommandLine.IndexOf("/ImportDalet", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Me.SelectedSourceSystem = SourceSystemEnum.Dalet
        ElseIf Environment.CommandLine.IndexOf("/mAirList", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Me.SelectedSourceSystem = SourceSystemEnum.mAirList
        Else
            Dim wnd As New SelectSystemWindow
            If Not wnd.ShowDialog() Then
                MainSplash.Close()
                Me.Shutdown(101)
                Exit Sub
            End If
        End If

        Dim playoutSystem As SourcePlayoutSystemBase
        Dim sourceDatasource As SourcePlayoutSystemBase.ImportDataSourceInfoBase

        ' Each branch creates the matching source system and asks it for a data source, silently
        ' when /silent was given. A Nothing data source means the prompt was cancelled, so the
        ' splash closes and the app exits with 101. Any enum value without a branch exits the same
        ' way.
        Select Case Me.SelectedSourceSystem
            Case SourceSystemEnum.Myriad4
                playoutSystem = New Myriadv4PlayoutSystem
                sourceDatasource = Await playoutSystem.PromptForDataSourceAsync(Nothing, Me.CmdLineSilent)
                If sourceDatasource Is Nothing Then
                    MainSplash.Close()
                    Me.Shutdown(101)
                    Exit Sub
                End If
            Case SourceSystemEnum.FortyTwoNet
                playoutSystem = New FortyTwoNetPlayoutSystem
                sourceDatasource = Await playoutSystem.PromptForDataSourceAsync(Nothing, Me.CmdLineSilent)
                If sourceDatasource Is Nothing Then
                    MainSplash.Close()
                    Me.Shutdown(101)
                    Exit Sub
                End If
            Case SourceSystemEnum.Dalet
                playoutSystem = New DaletPlayoutSystem
                sourceDatasource = Await playoutSystem.PromptForDataSourceAsync(Nothing, Me.CmdLineSilent)
                If sourceDatasource Is Nothing Then
                    MainSplash.Close()
                    Me.Shutdown(101)
                    Exit Sub
                End If
            Case SourceSystemEnum.EncoDAD
                playoutSystem = New EncoDADPlayoutSystem
                sourceDatasource = Await playoutSystem.PromptForDataSourceAsync(Nothing, Me.CmdLineSilent)
                If sourceDatasource Is Nothing Then
                    MainSplash.Close()
                    Me.Shutdown(101)
                    Exit Sub
                End If
            Case SourceSystemEnum.PlayoutONE
                playoutSystem = New PlayoutOnePlayoutSystem
                sourceDatasource = Await playoutSystem.PromptForDataSourceAsync(Nothing, Me.CmdLineSilent)
                If sourceDatasource Is Nothing Then
                    MainSplash.Close()
                    Me.Shutdown(101)
                    Exit Sub
                End If
            Case SourceSystemEnum.PlayItLive
                playoutSystem = New PlayItLivePlayoutSystem
                sourceDatasource = Await playoutSystem.PromptForDataSourceAsync(Nothing, Me.CmdLineSilent)
                If sourceDatasource Is Nothing Then
                    MainSplash.Close()
                    Me.Shutdown(101)
                    Exit Sub
                End If
            Case SourceSystemEnum.RCSSelector
                playoutSystem = New RCSSelectorSqlPlayoutSystem
                sourceDatasource = Await playoutSystem.PromptForDataSourceAsync(Nothing, Me.CmdLineSilent)
                If sourceDatasource Is Nothing Then
                    MainSplash.Close()
                    Me.Shutdown(101)
                    Exit Sub
                End If
            Case SourceSystemEnum.mAirList
                Dim m42Sys As New mAirListPlayoutSystem
                playoutSystem = m42Sys
                sourceDatasource = Await playoutSystem.PromptForDataSourceAsync(Nothing, Me.CmdLineSilent)
                If sourceDatasource Is Nothing Then
                    MainSplash.Close()
                    Me.Shutdown(101)
                    Exit Sub
                End If
            Case Else
                MainSplash.Close()
                Me.Shutdown(101)
                Exit Sub
        End Select

        ' The main window receives the chosen system and data source; assigning it to MainWindow
        ' lets Application_Exit close it.
        Dim mainWnd As New MainWindow With {.SourcePlayoutSystem = playoutSystem,
        .SourcePlayoutDataSource = sourceDatasource}

        Me.MainWindow = mainWnd

        ' Val of a missing switch yields 0. For example, /startCart=10 /endCart=20 limits the
        ' import to carts 10 to 20, while giving only one of them leaves the whole audio wall
        ' selected.
        Dim startCart As Integer = Val(GetStringSection2(Environment.CommandLine, "/startCart", "=", False, " ", True))
        Dim endCart As Integer = Val(GetStringSection2(Environment.CommandLine, "/endCart", "=", False, " ", True))

        If startCart > 0 And endCart > 0 Then
            mainWnd.ImportEntireAudioWall = False
            mainWnd.ImportAudioWallStartCart = startCart
            mainWnd.ImportAudioWallEndCart = endCart
        End If


        Me.MainWindow.Show()

        With Me.MainSplash
            .SetCurrentAction("Ready.")
            .LoadComplete()
        End With

        ' The splash has finished its work here, and nothing after this line uses it.
        Me.MainSplash = Nothing

        ' Runs the import automatically after the window is shown. The PlayoutOne test ignores
        ' case, so it also matches the /ImportPlayoutONE switch used for system selection. Adding
        ' /quit ends the process with code 0 once the import finishes.
        If Environment.CommandLine.IndexOf("/ImportAudioWall", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Await mainWnd.ImportV4AudioWallAsync(Me.CmdLineSilent)
            If Environment.CommandLine.IndexOf("/quit", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                Me.Shutdown(0)
                ExitMethod("Command line quit")
                Exit Sub
            End If
        ElseIf Environment.CommandLine.IndexOf("/ImportPlayoutOne", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Await mainWnd.UpgradePlayoutOneAsync(Me.CmdLineSilent)
            If Environment.CommandLine.IndexOf("/quit", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                Me.Shutdown(0)
                ExitMethod("Command line quit")
                Exit Sub
            End If
        End If

        ExitMethod()
    End Sub

    ''' <summary>
    ''' Steps run in order: profile, then logging, shared settings, database, playout-mode check and
    ''' location registration. Each later step depends on the earlier ones, and the first failure
    ''' returns its exit code. Returns 0 only when every step succeeds.
    ''' </summary>
    Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)

        EnterMethod()

        ' Set first because every later prompt in this method and in Application_Startup reads it.
        Me.CmdLineSilent = Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0

        ' --------------------------
        ' ----- Select Profile -----
        ' --------------------------
        Append("Selecting Profile")

        MainSplash.SetCurrentAction("Selecting profile...")

        Dim profile As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)

        ' With no /Profile switch and a single-profile setup, "Profile1" is used. Otherwise the
        ' user picks from a dialog preselected with the last profile, and an empty result counts
        ' as a cancel.
        If profile = "" Then
            If Not Profiles.IsMultiProfilesEnabled Then
                profile = "Profile1"
            Else
                Dim param As New Common6.UI.SelectProfileParams With {.SelectedProfileName = My.Settings.LastProfile}

                ' The splash is lowered so the profile dialog is not hidden behind it, then
                ' restored after.
                Me.MainSplash.TopMost = False

                profile = Common6.UI.SelectProfileWindow.Show(Me.MainSplash.Dialog, ProfileDescription.LocationTypeFlags.MyriadPlayoutAllApplications, Nothing,
                                                     param)

                If profile = "" Then
                    ExitMethod("No profile selected")
                    Return 1
                End If

                profile = param.SelectedProfileName

                Me.MainSplash.TopMost = Me.SplashIsTopMost
            End If
        End If

        ' Logging can only start here because the log folder sits under the chosen profile's local
        ' files directory; the command line is logged when arguments were passed.
        MediaEngCoreShared.AppLog.SetupLogging($"{GetLocalFilesDirectory(profile)}\Logs\MyriadUpgradeUtility6", AppLog.FileFlags.ForceNewLogFile Or AppLog.FileFlags.UserLogging)
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", $"Loaded Profile {profile}")

        If Environment.GetCommandLineArgs.Count > 1 Then
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", $"Command Line: {String.Join(" ", Environment.GetCommandLineArgs.Skip(1).ToArray)}")
        End If

        ' Remembered so the next run preselects this profile; a save failure is ignored.
        My.Settings.LastProfile = profile
        Try
            My.Settings.Save()
        Catch ex As Exception

        End Try

        Dim localFilesDirectory As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profile, MediaEngCoreShared.MyriadVersionEnum.Myriad6Utility)

        ' Startup stops if the profile's local files directory cannot be created.
        If Not CreateDirectory(localFilesDirectory, Me.CmdLineSilent) Then
            ExitMethod($"Failed to create Profile directory '{localFilesDirectory}'")
            Return ExitCodesEnum.FailedCreateDirectory
        End If

        MainSplash.SetCurrentAction("Loading shared settings...")

        Me.SharedSettings = New SharedSettings

        With Me.SharedSettings
            ' Silent mode turns off load reporting. Any result other than Good shows a message box
            ' and stops startup.
            Dim lpRes As SharedSettings.LoadSettingsResultEnum = .LoadProfile(profile, True, If(Me.CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))

            If lpRes <> SharedSettings.LoadSettingsResultEnum.Good Then
                MessageBox.Show("There is a problem with your Settings, " &
                        "please run the main Myriad Playout application to review the settings.",
                        GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ExitMethod("failed to SharedSettings.LoadProfile")
                Return ExitCodesEnum.FailedCreateDirectory

            End If

            My.Settings.LastProfile = profile
        End With

        ' ---------------------------
        ' ----- Select Database -----
        ' ---------------------------

        MainSplash.SetCurrentAction("Checking for database...")

        Dim dbName As String

        With Me.SharedSettings.FileLocations
            ' Get default database server name and type
            Dim database As String = ""

            ' A database named on the command line is used only if it exists on the configured
            ' server. Otherwise it is cleared, so the selection dialog is shown instead.
            If database = "" Then
                database = GetStringSection2(Environment.CommandLine, "/Database", "=", False, " ", True)

                If database > "" Then

                    MainSplash.SetCurrentAction($"Checking command line database '{database}' exists...")

                    If Databases.CheckDatabaseExists(.SqlConnectionSettings.ConnectionString, database, CmdLineSilent) Then
                        ' Database exists
                    Else
                        database = ""
                    End If
                End If
            End If

            dbName = database

            If dbName = "" Then
                Me.MainSplash.TopMost = False

                MainSplash.SetCurrentAction("Asking user to select database...")

                ' Preselects the last database used; an empty result means the user cancelled.
                Dim param As New SelectDatabaseParams With {.SelectedDatabase = My.Settings.LastDatabase, .AllowEditing = True}
                dbName = SelectDatabaseWindow.Show(Me.MainSplash.Dialog, .SqlConnectionSettings.ConnectionString,
                                                   DatabaseDescription.DatabaseTypeEnum.MyriadDatabase, "Select database", param)
                If dbName = "" Then
                    ExitMethod("User didn't select a database")
                    Return ExitCodesEnum.NoDatabaseSelected
                End If

                Me.MainSplash.TopMost = Me.SplashIsTopMost
            End If

            ' Persisted with the other user settings when Application_Exit saves them.
            My.Settings.LastDatabase = dbName

            MainSplash.SetCurrentAction($"Connecting to database '{dbName}'...")

            ' The database object is built from the shared file locations, so SharedSettings must
            ' be loaded first.
            Me.MyriadDatabase = New MyriadDatabase(Nothing, Me.SharedSettings.FileLocations, Nothing)

            With Me.MyriadDatabase
                MainSplash.SetCurrentAction($"Opening database '{dbName}'...")

                ' A failed open is logged and ends startup with FailedOpenMyriadDatabase.
                If Not Await .OpenDatabaseAsync(dbName, Me.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString,
                                     New MyriadDatabaseCore6.OpenDatabaseParams(True, Me.CmdLineSilent)) Then

                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", $"Failed to open database {dbName}")
                    ExitMethod("Failed to Open the Myriad Database")
                    Return ExitCodesEnum.FailedOpenMyriadDatabase
                End If

                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", $"Opened database {dbName}")
            End With
        End With

        With Me.MyriadDatabase
            ' The database must be set to the Myriad6 playout mode; any other mode shows a message
            ' and stops startup.
            If .DatabaseSettings.Media.DatabasePlayoutMode <> DatabasePlayoutModeEnum.Myriad6 Then
                MessageBox.Show("Your database has been configured by Myriad Schedule to only work with 3rd party playout " &
                    "systems so cannot be used with Myriad Playout." & vbNewLine & vbNewLine &
                    "Please contact GaldeLio for more information about the steps you should " &
                    "take prior to changing this setting.",
             GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ExitMethod2(, "Database is not configured for Myriad Playout")
                Return ExitCodesEnum.DatabaseNotConfiguredForPlayout
            End If
        End With

        MainSplash.SetCurrentAction("Getting/registering Location ID...")

        ' Registers this machine, software type, version and profile as a location in the
        ' database.
        Dim locationId As IntegerResult = Await Me.MyriadDatabase.RegisterLocationAsync _
            (New MyriadDatabaseCore6.RegisterLocationParams _
            (Environment.MachineName, LocationInfo.SoftwareTypeEnum.Myriad6UpgradeUtility,
            Common6.General.GetApplicationInformationalVersion(True), Nothing, profile))

        ' A result of 0 is treated as failure and ends startup.
        If locationId.Result = 0 Then
            ' Must be a group so can't use this!

            ExitMethod("Failed to Open the Myriad Database")
            Return ExitCodesEnum.FailedGetRegisterLocationId
        End If

        ' The same id is stored on both the settings and the database object so each one sees it.
        Me.SharedSettings.LocationId = locationId.Result
        Me.MyriadDatabase.LocationId = locationId.Result

        ExitMethod("Success")
        Return 0
    End Function

End Class

' Runs the application's startup sequence and returns an exit code, where any failing stage stops
' startup with its own code. It first decides the licensed feature set, then picks a profile and
' loads shared and playout settings. It then checks the SQL server, creates the media engine,
' optionally opens the directory database, and chooses and opens the main database. Last it
' registers this machine as a location and starts the helper services. Each stage depends on the
' ones before it: the main database needs the media engine settings and the directory database,
' and the Favourites model needs the hardware manager.
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Every early Return is preceded by ___BRDebug.ExitMethod2 so the startup trace stays balanced
    ''' with the EnterMethod2 call. The shared fields this method assigns (SharedSettings,
    ''' PlayoutSettings, DirectoryDatabase, MyriadDatabase, LocationInfo and the rest) are set only
    ''' as each stage succeeds, so a failure exit leaves the later ones unassigned.
    ''' </summary>
    Private Async Function StartEngineAsync(ByVal softwareType As LocationInfo.SoftwareTypeEnum) As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod2(DebugMode.Startup, "")

        ' When AzureStorage reports a connection, no license check runs at all and _LicenseManager
        ' is not assigned, which is why the security stage later tests LicenseManager for Nothing.
        If AzureStorage.IsConnected Then
            AllowedFeatures.LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Full
        Else
            With AllowedFeatures
                ' Command-line switches are found by a case-insensitive substring search anywhere
                ' in Environment.CommandLine, so "/licensefree" matches too; the same pattern is
                ' used for every switch in this method.
                If Environment.CommandLine.IndexOf("/LicenseFree", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    ' License-free mode switches off security, on-air control, logging and the
                    ' segue editor and allows zero QAEs, without ever creating a license manager.
                    .LicenseFreeMode = True
                    .Security = False
                    .OnAirControl = False
                    .LogPlayout = False
                    .LogEnabled = False
                    .SegueEditor = False
                    .MaximumNumberQae = 0
                    Metrics.SetRaygunUserId(My.Computer.Name & ":LicenseFree")
                Else
                    SetMainSplashAction(PlayoutStringResources.CheckingLicenseEllipsisText)
                    Dim suppressWarningUntilUtc As Date? = PlayoutSettingsCore.SuppressSupportExpiredWarningUntilUtc
                    Dim newLicenseManager As New LicenseManager(LIDETAILS, "MyriadPlayout5", True, True) With {
                        .RequestFeaturesDelegate = AddressOf RequestFeaturesCodeFeaturesHandler,
                        .SuppressSupportExpiredWarningUntilUtc = suppressWarningUntilUtc}
                    ' A False result from the license check ends startup as Unlicensed.
                    ' CmdLineSilent is passed through so a silent start does not prompt.
                    If Not Await newLicenseManager.GetValidLicenseAsync(LICENSE_PRODUCTID, My.Application.Info.AssemblyName, False, CmdLineSilent) Then
                        ___BRDebug.ExitMethod2(DebugMode.Startup, "Unlicensed")
                        Return ExitCodesEnum.Unlicensed
                    End If
                    ' FeaturesCode is a comma-separated string whose first character selects the
                    ' license type. For example "F,AP,qcount=3" gives Full with AutoPlayer on. The
                    ' ",AP" test uses > 0, which works because position 0 always holds the type
                    ' letter.
                    If newLicenseManager.FeaturesCode > "" Then
                        .AutoPlayer = newLicenseManager.FeaturesCode.IndexOf(",AP", StringComparison.InvariantCultureIgnoreCase) > 0
                        ' The QAE limit defaults to 1 here, and only a Full license can raise it
                        ' through a qcount entry below.
                        .MaximumNumberQae = 1
                        Select Case Left(newLicenseManager.FeaturesCode, 1)
                            Case "F"
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Full
                            Case "A"
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Admin
                            Case "L"
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Lite
                            ' A schedule-only license is rejected outright after telling the user,
                            ' rather than being treated as an unlicensed type.
                            Case "S"
                                MessageBox.Show(PlayoutStringResources.CurrentLicenseOnlyEnablesMyriadScheduleToUseMyriadPlayoutAppNeedNewLicenseText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
                                ___BRDebug.ExitMethod2(DebugMode.Startup, "Schedule only license")
                                Return ExitCodesEnum.Unlicensed
                            ' Any unrecognised leading letter falls to Unlicensed, which the
                            ' feature Select below turns into the restricted feature set.
                            Case Else
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Unlicensed
                        End Select
                        ' /AdminLicense and /ScheduleLicense can only lower the licensed type: it
                        ' is capped at Admin when its enum value ranks above Admin, and left
                        ' unchanged otherwise. /LiteLicense does the same with Lite as the cap.
                        If Environment.CommandLine.IndexOf("/AdminLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 OrElse Environment.CommandLine.IndexOf("/ScheduleLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            If .LicenseType > AllowedFeaturesClass.LicenseTypeEnum.Admin Then
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Admin
                            End If
                        End If
                        If Environment.CommandLine.IndexOf("/LiteLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso .LicenseType > AllowedFeaturesClass.LicenseTypeEnum.Lite Then
                            .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Lite
                        End If
                        Select Case .LicenseType
                            Case AllowedFeaturesClass.LicenseTypeEnum.Full
                                ' Only a Full license reads the count entries. For
                                ' "F,qcount=4,scount=2", Substring(7) skips the seven characters
                                ' of "qcount=" and gives 4 QAEs and 2 splits. A non-numeric value
                                ' makes TryParse write 0 into the target.
                                For Each feature As String In newLicenseManager.FeaturesCode.Split(","c)
                                    If feature.StartsWith("qcount=", StringComparison.InvariantCultureIgnoreCase) Then
                                        Integer.TryParse(feature.Substring(7), .MaximumNumberQae)
                                    ElseIf feature.StartsWith("scount=", StringComparison.InvariantCultureIgnoreCase) Then
                                        Integer.TryParse(feature.Substring(7), .MaximumNumberSplits)
                                    End If
                                Next
                            Case AllowedFeaturesClass.LicenseTypeEnum.Admin
                                .LogPlayout = False
                                .OnAirControl = False
                            Case AllowedFeaturesClass.LicenseTypeEnum.Lite
                                .LogEnabled = False
                                .LogPlayout = False
                                .SegueEditor = False
                                .OnAirControl = True
                            ' The Unlicensed case disables logging, on-air control and the segue
                            ' editor but turns SmartInfo on.
                            Case Else
                                .LogEnabled = False
                                .LogPlayout = False
                                .OnAirControl = False
                                .SegueEditor = False
                                .SmartInfo = True
                        End Select
                    End If
                    ' The manager is kept even when FeaturesCode was empty. In that case the
                    ' feature flags keep whatever values AllowedFeatures already held.
                    _LicenseManager = newLicenseManager
                    If newLicenseManager.IsEvaluationLicense Then
                        Metrics.SetRaygunUserId(My.Computer.Name & ":IsEvaluationLicense")
                    Else
                        Metrics.SetRaygunUserId(My.Computer.Name & ":" & newLicenseManager.PSQUID & ":" & newLicenseManager.LicenseName)
                    End If
                End If
                ' These two switch checks run after both the license-free and licensed paths. They
                ' reapply the Lite and Admin restrictions even when no FeaturesCode was processed,
                ' for example together with /LicenseFree.
                If Environment.CommandLine.IndexOf("/LiteLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .LogEnabled = False
                    .LogPlayout = False
                    .SegueEditor = False
                    .OnAirControl = True
                End If
                If Environment.CommandLine.IndexOf("/AdminLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .LogPlayout = False
                    .OnAirControl = False
                End If
            End With
        End If

        SetMainSplashAction(GeneralResources.SelectingProfileEllipsisText)
        ' Profile precedence works like this. If the last session's QAE was still running and a
        ' last profile is recorded, that profile overrides any /Profile value. Otherwise the
        ' command-line value is used. If neither gives a name, the result is "Profile1" when
        ' multiple profiles are disabled, or the user's choice from the selection dialog.
        Dim selectedProfile As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        If CmdLineSilent Then
            SuppressApplicationMessageBoxes = True
        End If
        Dim lastProfile As String = PlayoutSettingsCore.GetLastProfile(LocationInfo.SoftwareTypeEnum.Playout)
        ' The `And` here evaluates both operands. A string compared with > "" is True only when it
        ' is non-empty, and VB treats Nothing as empty in that comparison.
        If PlayoutSettingsCore.GetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout) And lastProfile > "" Then
            selectedProfile = lastProfile
        End If
        If selectedProfile = "" Then
            If Not Profiles.IsMultiProfilesEnabled Then
                selectedProfile = "Profile1"
            Else
                Dim profileParams As New SelectProfileParams With {.SelectedProfileName = lastProfile}
                ' The splash stays on top unless a modal dialog is shown. Clearing TopMost first
                ' keeps the dialog from being hidden behind it, and SplashIsTopMost restores the
                ' previous state afterwards.
                MainSplash.TopMost = False
                selectedProfile = SelectProfileWindow.Show(MainSplash.Dialog, ProfileDescription.LocationTypeFlags.Local Or ProfileDescription.LocationTypeFlags.Playout, Nothing, profileParams)
                If selectedProfile = "" Then
                    ___BRDebug.ExitMethod2(DebugMode.Startup, "No profile selected")
                    Return ExitCodesEnum.ProfileError
                End If
                MainSplash.TopMost = SplashIsTopMost
            End If
        End If
        ProfileName = selectedProfile
        ProfileDescription = Profiles.ReadProfile(selectedProfile)
        ' The per-profile local files directory must exist before any settings are loaded. If it
        ' cannot be created, startup fails with ProfileError.
        If Not SharedMethods.CreateDirectory(MediaEngCoreShared.GetMyriadLocalFilesDirectory(selectedProfile, MediaEngCoreShared.MyriadVersionEnum.Myriad6), CmdLineSilent) Then
            ___BRDebug.ExitMethod2(DebugMode.Startup, "Couldn't create Profile folder")
            Return ExitCodesEnum.ProfileError
        End If

        SetMainSplashAction(DatabaseResources.LoadingSharedSettingsEllipsisText)
        Dim lastQaeWasRunning As Boolean = PlayoutSettingsCore.GetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout)
        Dim newSharedSettings As SharedSettings = Nothing
        Dim newPlayoutSettings As PlayoutSettings = Nothing
        If newSharedSettings Is Nothing Then
            newSharedSettings = New SharedSettings()
            Dim loadResult As SharedSettings.LoadSettingsResultEnum = newSharedSettings.LoadProfile(ProfileName, False, If(CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))
            ' The setup wizard runs when the profile's shared settings are not found, or when
            ' /setupwizard is given even if they exist. After the wizard, the settings are
            ' reloaded into a fresh SharedSettings instance.
            If loadResult = SharedSettings.LoadSettingsResultEnum.NotFound Or Environment.CommandLine.IndexOf("/setupwizard", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                IsFirstRun = True
                If Not DoSetupWizard() Then
                    ___BRDebug.ExitMethod2(DebugMode.Startup, "Setup wizard cancelled")
                    Return ExitCodesEnum.SetupWizardCancelled
                End If
                newSharedSettings = New SharedSettings()
                loadResult = newSharedSettings.LoadProfile(ProfileName, False, If(CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))
            End If
            ' Anything other than plain Success, including SuccessWithWarnings on the first load,
            ' sends the user to the settings window. The retry after that window, which passes
            ' True as the second argument, accepts warnings as well.
            If loadResult <> SharedSettings.LoadSettingsResultEnum.Success Then
                ' Clearing the last-running and on-air flags stops the next start from
                ' automatically reusing this profile and its last database, since both choices
                ' depend on GetLastQaeWasRunning.
                PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout, False)
                PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.Playout, False)
                If Not (New PlayoutSettingsWindow(ProfileName, PlayoutSettingsWindow.DisplaySettingsFlags.Normal).ShowDialog()) Then
                    ___BRDebug.ExitMethod2(DebugMode.Startup, "failed to get new SharedSettings from user")
                    Return ExitCodesEnum.SettingsError
                End If
                loadResult = newSharedSettings.LoadProfile(ProfileName, True, If(CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))
                If loadResult <> SharedSettings.LoadSettingsResultEnum.SuccessWithWarnings AndAlso loadResult <> SharedSettings.LoadSettingsResultEnum.Success Then
                    ___BRDebug.ExitMethod2(DebugMode.Startup, "failed to SharedSettings.LoadProfile after user edit")
                    Return ExitCodesEnum.SettingsError
                End If
            End If
        End If
        SharedSettings = newSharedSettings
        If newPlayoutSettings Is Nothing Then
            SetMainSplashAction(PlayoutStringResources.LoadingPlayoutSettingsEllipsisText)
            newPlayoutSettings = New PlayoutSettings(softwareType)
            If Not newPlayoutSettings.LoadProfile(ProfileName, False) Then
                PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout, False)
                PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.Playout, False)
                ___BRDebug.ExitMethod2(DebugMode.Startup, "couldn't load Playout Settings")
                Return ExitCodesEnum.PlayoutSettingsError
            End If
        End If
        PlayoutSettings = newPlayoutSettings
        ' The profile is recorded as the last one used only after both settings objects have
        ' loaded successfully.
        PlayoutSettingsCore.SetLastProfile(LocationInfo.SoftwareTypeEnum.Playout, ProfileName)
        ScriptingHelper2.CacheScriptObjectTypes(IO.Path.Combine(SharedSettings.FileLocations.Data, "commands_types.txt"))

        With SharedSettings.FileLocations.SqlConnectionSettings
            SetMainSplashAction(DatabaseResources.TestingConnectionToDatabaseServerEllipsisText)
            ' For a localdb connection string, a short test is run first and its result is
            ' ignored. Only the second test, with the longer argument, decides whether startup
            ' continues.
            If .ConnectionString.IndexOf("localdb", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                Await .TestServerConnectionAsync(5, True)
            End If
            If Not Await .TestServerConnectionAsync(10, CmdLineSilent) Then
                ___BRDebug.ExitMethod2(DebugMode.Startup, "failed to Test connection to the database server")
                Return ExitCodesEnum.SettingsError
            End If
        End With

        Dim appType As MediaEngineSettings.LoadProfileAppTypeEnum = MediaEngineSettings.LoadProfileAppTypeEnum.Playout
        Dim playerType As MediaEngine.PlayerTypeEnum = PlayoutSettings.MediaEngineConnection.MediaEngineType
        Dim remoteEngineHost As String = PlayoutSettings.MediaEngineConnection.RemoteEngineHostAddress
        ' /RemoteEngine forces the remote player type and replaces the configured host only when a
        ' value follows the switch. /localengine is tested afterwards, so it wins when both
        ' switches are present.
        If Environment.CommandLine.IndexOf("/remoteengine", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Dim commandLineHost As String = GetStringSection2(Environment.CommandLine, "/RemoteEngine", "=", False, " ", True)
            If commandLineHost > "" Then
                remoteEngineHost = commandLineHost
            End If
            playerType = MediaEngine.PlayerTypeEnum.Remote
        End If
        If Environment.CommandLine.IndexOf("/localengine", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            playerType = MediaEngine.PlayerTypeEnum.Local
        End If
        SetMainSplashAction(String.Format(PlayoutStringResources.LoadingMediaEngine01EllipsisText, EnumFunctions.EnumDescription(playerType), If(playerType = MediaEngine.PlayerTypeEnum.Remote, ":" & remoteEngineHost, "")))
        ' The media engine has to exist before the main database is created, because that
        ' database's constructor receives _MediaEngine.Settings.
        If Not Await CreateSharedMediaEngineAsync(ProfileName, appType, playerType, remoteEngineHost) Then
            ___BRDebug.ExitMethod2(DebugMode.Startup, "failed to load media engine")
            Return ExitCodesEnum.MediaEngineError
        End If

        If AllowedFeatures.Security Then
            SetMainSplashAction(PlayoutStringResources.LoadingUserSecurityDatabaseEllipsisText)
            ' The directory product info uses a fixed evaluation name and id for evaluation
            ' licenses, and the license's own name and id otherwise. Empty strings are used when
            ' no license manager exists, as on the AzureStorage-connected path.
            Dim directoryProductInfo As ProductInfo
            If LicenseManager IsNot Nothing Then
                If LicenseManager.IsEvaluationLicense Then
                    directoryProductInfo = New ProductInfo("Evaluation", "EVAL", MYRIAD_DIRECTORY_APPNAME, LICENSE_PRODUCTID)
                Else
                    directoryProductInfo = New ProductInfo(LicenseManager.LicenseName, LicenseManager.PSQUID, MYRIAD_DIRECTORY_APPNAME, LICENSE_PRODUCTID)
                End If
            Else
                directoryProductInfo = New ProductInfo("", "", MYRIAD_DIRECTORY_APPNAME, LICENSE_PRODUCTID)
            End If
            Dim directoryDb As New DirectoryDatabase(directoryProductInfo)
            With directoryDb
                .LoadProfile(SharedSettings.ProfileName, True)
                .SqlConnectionSettings = New SqlConnectionSettings(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
            End With
            ' A custom directory database name applies only when the option is enabled and the
            ' name is non-empty. Otherwise the directory keeps the name it loaded from its
            ' profile.
            If SharedSettings.FileLocations.UseCustomDirectoryName AndAlso SharedSettings.FileLocations.CustomDirectoryName > "" Then
                directoryDb.DatabaseName = SharedSettings.FileLocations.CustomDirectoryName
            End If
            ' A thrown exception while opening the directory database is reported and mapped to
            ' the same exit code as a False result.
            Try
                If Not Await directoryDb.OpenDefaultDatabaseAsync(True, CmdLineSilent) Then
                    ___BRDebug.ExitMethod2(DebugMode.Startup, "failed to open Directory Database")
                    Return ExitCodesEnum.DirectoryDatabaseError
                End If
            Catch ex As Exception
                ___BRDebug.ReportError(DatabaseResources.OpeningTheDirectoryDatabaseErrorText, ex, CmdLineSilent)
                ___BRDebug.ExitMethod2(DebugMode.Startup, "failed to open Directory Database")
                Return ExitCodesEnum.DirectoryDatabaseError
            End Try
            Dim securityResult As ExitCodesEnum = Await DbCoreShared.CheckDirectoryAppSecurityAreas(directoryDb, CmdLineSilent)
            If securityResult <> ExitCodesEnum.Success Then
                ___BRDebug.ExitMethod2(DebugMode.Startup, "checking the Directory Application and security information ")
                Return securityResult
            End If
            ' When no contact is enabled for login, a default user account is created from
            ' AzureStorage, so the directory always has at least an attempt at one login.
            If Await directoryDb.ReadNumberLoginEnabledContactsAsync(True, CmdLineSilent) = 0 Then
                Await DbCoreShared.CreateDefaultUserAccountFromAzureAsync(directoryDb, CmdLineSilent)
            End If
            ' DirectoryDatabase is assigned only inside this security branch. With security off it
            ' is never set here, and the main database then receives whatever value
            ' DirectoryDatabase already holds.
            DirectoryDatabase = directoryDb
            If lastQaeWasRunning Then
                Await directoryDb.AddEventAsync(New GaldeLio.Directory6.EventItem(2004, 1, "", DirectoryEventStatusEnum.None))
            End If
        End If

        With SharedSettings.FileLocations
            SetMainSplashAction(DatabaseResources.CheckingForDatabaseEllipsisText)
            Dim lastDatabase As String = _PlayoutSettings.LastDatabase
            Dim databaseName As String = ""
            Dim skipDatabaseCheck As Boolean = False
            ' A /Database value takes priority over everything else. If the named database does
            ' not exist, the value is cleared and the last and startup databases are not tried, so
            ' startup goes straight to the selection dialog.
            Dim commandLineDatabase As String = GetStringSection2(Environment.CommandLine, "/Database", "=", False, " ", True)
            If commandLineDatabase > "" Then
                SetMainSplashAction(String.Format(DatabaseResources.CheckingCommandLineDatabaseExistsEllipsisText, commandLineDatabase))
                If skipDatabaseCheck Then
                    databaseName = commandLineDatabase
                ElseIf Await Databases.CheckDatabaseExistsAsync(.SqlConnectionSettings.ConnectionString, commandLineDatabase, CmdLineSilent) Then
                    databaseName = commandLineDatabase
                Else
                    commandLineDatabase = ""
                End If
            Else
                ' The previous session's database is reused only when that session's QAE was still
                ' running. If it no longer exists, the running flags are cleared so later starts
                ' do not try it again.
                If lastQaeWasRunning And lastDatabase > "" Then
                    SetMainSplashAction(String.Format(PlayoutStringResources.CheckingPreviousDatabase0ExistsEllipsisText, lastDatabase))
                    If skipDatabaseCheck Then
                        databaseName = lastDatabase
                    ElseIf Await Databases.CheckDatabaseExistsAsync(.SqlConnectionSettings.ConnectionString, lastDatabase, CmdLineSilent) Then
                        databaseName = lastDatabase
                    Else
                        lastDatabase = ""
                        PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout, False)
                        PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.Playout, False)
                    End If
                End If
                If databaseName = "" Then
                    With _PlayoutSettings.Startup
                        ' This is the third source: the configured startup database, used only
                        ' when AutoOpenDatabase is on and the database exists on the server.
                        If .AutoOpenDatabase And .InitialDatabase > "" Then
                            SetMainSplashAction(String.Format(PlayoutStringResources.CheckingStartupDatabaseValueExistsEllipsisText, .InitialDatabase))
                            If skipDatabaseCheck Then
                                databaseName = .InitialDatabase
                            ElseIf Await Databases.CheckDatabaseExistsAsync(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, .InitialDatabase, CmdLineSilent) Then
                                databaseName = .InitialDatabase
                            End If
                        End If
                    End With
                End If
            End If

            If skipDatabaseCheck AndAlso databaseName > "" Then
                Dim retryDelay As TimeSpan = TimeSpan.FromSeconds(5)
                Do Until Await Databases.CheckDatabaseExistsAsync(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, databaseName, CmdLineSilent)
                    SetMainSplashAction(String.Format(PlayoutStringResources.WaitingSecondsToReCheckDatabase1ExistsEllipsisText, retryDelay.TotalSeconds, databaseName))
                    Await Task.Delay(retryDelay)
                Loop
            End If

            If databaseName = "" Then
                Dim databaseParams As New SelectDatabaseParams With {.SelectedDatabase = _PlayoutSettings.LastDatabase, .AllowEditing = True}
                Dim existingDatabases As List(Of DatabaseDescription) = Databases.ReadAllDatabaseDescriptions(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.Myriad6, 2, CmdLineSilent)
                ' When the server has no databases of this type (the read returned Nothing or an
                ' empty list), a default database is created and preselected. If creation fails,
                ' the dialog opens with the last database preselected.
                If existingDatabases Is Nothing OrElse existingDatabases.Count = 0 Then
                    Dim defaultDatabaseName As String = "Myriad6"
                    If Databases.CreateDatabase(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, defaultDatabaseName, DatabaseDescription.DatabaseTypeEnum.Myriad6, CmdLineSilent) Then
                        databaseParams.SelectedDatabase = defaultDatabaseName
                    End If
                End If
                MainSplash.TopMost = False
                SetMainSplashAction(DatabaseResources.AskingUserToSelectDatabaseEllipsisText)
                databaseName = SelectDatabaseWindow.Show(MainSplash.Dialog, SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.Myriad6, "Select database", databaseParams)
                If databaseName = "" Then
                    ___BRDebug.ExitMethod2(DebugMode.Startup, "User didn't select a database")
                    Return ExitCodesEnum.NoDatabaseSelected
                End If
                MainSplash.TopMost = SplashIsTopMost
            End If
            ' The chosen name is stored as LastDatabase before opening. Further down it is also
            ' used to seed a blank startup database.
            _PlayoutSettings.LastDatabase = databaseName

            SetMainSplashAction(String.Format(DatabaseResources.ConnectingToDatabaseValueEllipsisText, databaseName))
            Dim openParams As New OpenDatabaseParams(True, CmdLineSilent)
            MyriadDatabase = New MyriadDatabase(_MediaEngine.Settings, SharedSettings.FileLocations, DirectoryDatabase)
            SetMainSplashAction(String.Format(DatabaseResources.OpeningDatabaseValueEllipsisText, databaseName))
            If Not Await MyriadDatabase.OpenDatabaseAsync(databaseName, SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, openParams) Then
                ___BRDebug.ExitMethod2(DebugMode.Startup, "Failed to Open the Myriad Database")
                Return ExitCodesEnum.DatabaseOpenError
            End If
            ' Startup is refused when the database's playout mode is set for a different playout
            ' system, even though the database opened successfully.
            If MyriadDatabase.DatabaseSettings.Media.DatabasePlayoutMode <> DatabasePlayoutModeEnum.MyriadPlayout Then
                MessageBox.Show(PlayoutStringResources.DatabaseHasBeenConfiguredByMyriadScheduleToOnlyWorkWith3RdPartyPlayoutSystemsText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                ___BRDebug.ExitMethod2(DebugMode.Startup, "Database is not configured for Myriad Playout")
                Return ExitCodesEnum.DatabaseNotForMyriadPlayout
            End If
            ' Replication storage is only ever switched on in the directory settings to match the
            ' main database, never off, and the settings are written only when they change.
            If MyriadDatabase.DatabaseSettings.Remote.StoreReplicationInformation AndAlso Not DirectoryDatabase.DirectorySettings.StoreReplicationInformation Then
                DirectoryDatabase.DirectorySettings.StoreReplicationInformation = True
                DirectoryDatabase.WriteSettings(DirectoryDatabase.DirectorySettings)
            End If
            If Not AzureStorage.IsConnected Then
                MyriadDatabase.StartHousekeepingTimer(False)
            End If
            Metrics.AddRaygunTag("AudioFormat" & MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat.FormatType.ToString())
            DbCoreUIShared.SharedPrimaryMyriadDatabase = MyriadDatabase

            SetMainSplashAction(GeneralResources.GettingRegisteringLocationIdEllipsisText)
            Dim machineName As String = AzureStorage.GetEffectiveMachineName()
            Dim locationName As String = AzureStorage.GetDefaultLocationName("Playout")
            Dim registerResult As IntegerResult = Await MyriadDatabase.RegisterLocationAsync(New RegisterLocationParams(machineName, PlayoutSettings.SoftwareType, ___BRGeneral.GetApplicationInformationalVersion(True), locationName, ProfileName))
            ' A location id of 0 means registration failed, and the result's failure message is
            ' shown. The id then has to be copied into SharedSettings and the database before
            ' location info and API keys are read or written, since both calls use it.
            If registerResult.Result = 0 Then
                MessageBox.Show(If(registerResult?.FailOrExceptionMessage(), ""), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                ___BRDebug.ExitMethod2(DebugMode.Startup, "Failed to Open the Myriad Database")
                Return ExitCodesEnum.RegisterLocationError
            End If
            SharedSettings.LocationId = registerResult.Result
            MyriadDatabase.LocationId = SharedSettings.LocationId
            LocationInfo = Await MyriadDatabase.ReadLocationInfoAsync(SharedSettings.LocationId, CmdLineSilent)

            ' The key set is written even when neither key is required, in which case it holds no
            ' keys at all.
            Dim apiKeys As New ApiKeyInformation()
            If PlayoutSettings.Connections.RequireOpenApiReadKey Then
                apiKeys.OpenApi.ReadKeys.Add(New ApiKeyInformation.KeyInfo With {.Value = PlayoutSettings.Connections.OpenApiReadKey})
            End If
            If PlayoutSettings.Connections.RequireOpenApiWriteKey Then
                apiKeys.OpenApi.WriteKeys.Add(New ApiKeyInformation.KeyInfo With {.Value = PlayoutSettings.Connections.OpenApiWriteKey})
            End If
            Await MyriadDatabase.WriteApiKeysForLocationAsync(SharedSettings.LocationId, apiKeys)

            ' This block runs only for a station with a name but no station id, when database
            ' location is not bypassed. It copies the station name into the database description
            ' and the directory company name. It also sets the directory login policy to no blank
            ' passwords, email login allowed and unique primary emails, and writes the directory
            ' settings only if something changed.
            If AzureStorage.StationName > "" AndAlso AzureStorage.StationId = 0 AndAlso Not AzureStorage.CurrentSettings.DatabasesLocationBypassed Then
                Dim directorySettingsChanged As Boolean
                If Not AzureStorage.StationName.Equals(MyriadDatabase.DatabaseDescription?.Description, StringComparison.InvariantCulture) Then
                    MyriadDatabase.DatabaseDescription.Description = AzureStorage.StationName
                    Using connection As SqlClient.SqlConnection = Await MyriadDatabase.GetNewDbConnectionAsync(False)
                        Await DatabaseMethods.SetDatabaseDescriptionAsync(connection, DatabaseDescription.DatabaseTypeEnum.Myriad6, 0, MyriadDatabase.DatabaseDescription.Description)
                    End Using
                End If
                If DirectoryDatabase?.DirectorySettings IsNot Nothing Then
                    With DirectoryDatabase.DirectorySettings
                        If Not AzureStorage.StationName.Equals(.CompanyName, StringComparison.InvariantCulture) Then
                            .CompanyName = AzureStorage.StationName
                            directorySettingsChanged = True
                        End If
                        If .AllowBlankPasswords Or Not .AllowLoginViaEmailAddress Or Not .PrimaryEmailAddressesMustBeUnique Then
                            .AllowBlankPasswords = False
                            .AllowLoginViaEmailAddress = True
                            .PrimaryEmailAddressesMustBeUnique = True
                            directorySettingsChanged = True
                        End If
                        If directorySettingsChanged Then
                            DirectoryDatabase.WriteSettings(DirectoryDatabase.DirectorySettings)
                        End If
                    End With
                End If
            End If

            ' Local media caching needs three things: the feature, the profile setting, and no
            ' /DisableLocalCache switch. If the process lookup throws, the sync tool is treated as
            ' not running and a start is attempted.
            If AllowedFeatures.LocalMediaCache AndAlso .IsLocalCacheEnabled AndAlso Environment.CommandLine.IndexOf("/DisableLocalCache", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                Dim localSyncRunning As Boolean = False
                Try
                    Dim localSyncProcesses() As Process = Process.GetProcessesByName("MyriadPlayoutLocalSync6")
                    If localSyncProcesses IsNot Nothing AndAlso localSyncProcesses.Length > 0 Then
                        localSyncRunning = True
                    End If
                Catch ex As Exception
                End Try
                If Not localSyncRunning Then
                    Dim localSyncPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "MyriadPlayoutLocalSync6.exe")
                    If Not ___BRGeneral.CheckFileExists(localSyncPath) Then
                        MessageBox.Show(String.Format(PlayoutStringResources.LocalSyncToolNotFoundInLocationBelowSoLocalMediaCachingNotAvailableText, vbCrLf, localSyncPath), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    Else
                        ' The profile name is quoted so a name containing spaces reaches the sync
                        ' tool as one argument. WaitForInputIdle holds startup until the new
                        ' process is ready for input, and any failure is reported without stopping
                        ' startup.
                        Dim localSyncStartInfo As New ProcessStartInfo(localSyncPath, String.Format("/minimised /Profile=""{0}""", SharedSettings.ProfileName))
                        Try
                            Process.Start(localSyncStartInfo).WaitForInputIdle()
                        Catch ex As Exception
                            ___BRDebug.ReportError(PlayoutStringResources.StartingLocalSyncApplicationText, ex, CmdLineSilent)
                        End Try
                    End If
                End If
            End If
        End With

        ' For a remote engine, the current player configuration is processed once before
        ' subscribing to its update event, so later changes arrive through the handler. Play log
        ' retrieval is started without being awaited.
        If MediaEngine.PlayersType = MediaEngine.PlayerTypeEnum.Remote Then
            Await ProcessMediaConfigurationChangedAsync(MediaEngine.RemoteMediaEngineClient, EventArgs.Empty)
            AddHandler MediaEngine.RemoteMediaEngineClient.MediaPlayersConfigurationUpdatedEvent, AddressOf HandleMediaConfigurationChangedEventAsync
            SetMainSplashAction(String.Format(PlayoutStringResources.CheckingForPendingPlaylogsOnRemoteEngine0EllipsisText, remoteEngineHost))
            MediaEngine.RemoteMediaEngineClient.RetrievePlayLogsAsync()
        End If

        With PlayoutSettings
            ' A blank startup database is seeded from LastDatabase, which was just set above, and
            ' saved. This makes the first database opened under a profile its startup database.
            If String.IsNullOrWhiteSpace(.Startup.InitialDatabase) Then
                .Startup.InitialDatabase = .LastDatabase
                .SaveProfile()
            End If
            With .Connections
                ___BRDebug.Append("Creating command handler", DebugMode.Startup, DebugIndent.None)
                SetMainSplashAction(PlayoutStringResources.CreatingCommandHandlerEllipsisText)
                ' The command processor is created unconditionally. The TCP, UDP and serial inputs
                ' start only when their setting is enabled, each on its configured port.
                CommandProcessor = New Commands.Processor()
                If .CmdProcessorTcpListenerEnabled Then
                    CommandProcessor.StartTcpListener(.CmdProcessorTcpListenerPort, TimeSpan.FromMilliseconds(-1))
                End If
                If .CmdProcessorUdpListenerEnabled Then
                    My.Application.CommandProcessor.StartUdpClient(.CmdProcessorUdpListenerPort)
                End If
                If .CmdProcessorSerialPortEnabled Then
                    My.Application.CommandProcessor.StartSerialConnection(.CmdProcessorSerialPort)
                End If
                ___BRDebug.Append("Loading Hardware Manager", DebugMode.Startup, DebugIndent.None)
                SetMainSplashAction(PlayoutStringResources.LoadingHardwareManagerEllipsisText)
                MainSplash.TopMost = False
                LoadHardwareManager()
                MainSplash.TopMost = SplashIsTopMost
            End With
        End With

        If MyriadDatabase IsNot Nothing Then
            SetMainSplashAction(FavouritesResources.InitialisingFavouritesEllipsisText)
            ' Favourites receives HardwareManager, so it has to be built after LoadHardwareManager
            ' above.
            Favourites = New FavouritesModel(MyriadDatabase, SharedSettings)
            With Favourites
                .AppCallback = Me
                .SharedSettings = SharedSettings
                .MediaEngine = MediaEngine
                .HardwareManager = HardwareManager
            End With
        End If

        SetMainSplashAction(PlayoutStringResources.InitialisingPadEllipsisText)
        PadMediaListPlayer = New MediaListPlayer()
        With PadMediaListPlayer
            .RaisePlayLogEvents = False
            .MediaList = New MediaList With {.ObserveItemChanges = True}
            .MediaPlayers = MediaEngine.MediaPlayers
        End With

        If AllowedFeatures.AutoPlayer Then
            AutoPlayerViewModel = New AutoPlayerViewModel()
        End If
        If AllowedFeatures.SmartInfo Then
            Dim downloadItemInformation As Boolean = PlayoutSettings.SmartInfo.DownloadItemInformation
            SmartInfoEngines = New SmartInfoEngines(MyriadDatabase, MyriadDatabase.DatabaseSettings.SmartInfo, downloadItemInformation)
        End If
        ' The web service host gets the SmartInfo engine only when SmartInfo is enabled. Otherwise
        ' SmartInfoEngines is unset and the null-conditional call passes Nothing.
        SharedWebServiceHost = New Connections.WebServiceHost(PlayoutSettings, MyriadDatabase, MediaEngine, SmartInfoEngines?.GetEngine(0, 0, CmdLineSilent))

        If HardwareManager IsNot Nothing Then
            ' Both status types are set on for one second under the "AppStartup" key, and only
            ' when a hardware manager was loaded.
            HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(2, HardwareLineStateEnum.On, TimeSpan.FromSeconds(1), "AppStartup")
            HardwareManager.SetHardwareStatusLines(Of MediaEditorStatus)(2, HardwareLineStateEnum.On, TimeSpan.FromSeconds(1), "AppStartup")
        End If

        ___BRDebug.ExitMethod2(DebugMode.Startup, "")
        Return ExitCodesEnum.Success
    End Function

End Class

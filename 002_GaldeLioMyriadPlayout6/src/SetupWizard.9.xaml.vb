' Finishes the setup wizard by saving the chosen options. WriteFinalOptionsAsync works in a fixed
' order. It may first open a directory database and create an account for the current Windows
' login. It then saves the playout settings and opens the Myriad database if it is not already
' open. A new database then gets its full configuration, while an existing one only has its file
' and database locations written to the shared profile. The method returns False at the first
' blocking failure, but several later failures only raise a warning box and the flow continues.
' FinishSetupAsync later stores the metrics choice, closes whichever of the shared _MyriadDatabase
' and _DirectoryDatabase fields are still set, and tracks metrics.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Configuration
Imports GaldeLio.MyriadPlayoutCore6.DeviceControl
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6

Partial Class SetupWizard

    Inherits Window
    Implements INotifyPropertyChanged


#Region "Options"

    ''' <summary>
    ''' Writes out the final options.
    ''' </summary>
    Private Async Function WriteFinalOptionsAsync(args As WizardNavigationArgs) As Task(Of Boolean)

        ' The profile name is read once and used both by the directory database and by the shared
        ' profile in the existing-database branch.
        Dim profileName As String = Application.ProfileName


#Region "Directory Database"

        ' This block runs at most once per successful attempt. _DidCreateUserAccount is set after
        ' success, and each failure path clears _DirectoryDatabase so that a later call can try
        ' again from scratch.
        If AutoCreateUserAccount AndAlso (Not _DidCreateUserAccount) AndAlso (_DirectoryDatabase Is Nothing) Then

            Dim setupProductInfo As New ProductInfo("SetupWizard", "SETUP", "Myriad Playout v6", 10105)
            _DirectoryDatabase = New DirectoryDatabase(setupProductInfo)
            With _DirectoryDatabase
                .LoadProfile(profileName, True)
                .SqlConnectionSettings = New Common6.SqlConnectionSettings(SQLConnectionSettings.ConnectionString)

                Try
                    ' The open runs on a thread-pool thread so the wizard window stays responsive.
                    ' If it returns False, the field is cleared and the wizard stops before any
                    ' settings are written.
                    If Not Await Task.Run(Function() .OpenDatabaseAsync()) Then
                        _DirectoryDatabase = Nothing
                        Return False
                    End If

                    Try
                        Await _DirectoryDatabase.CreateContactForWindowsLoginAsync(False)
                        _DidCreateUserAccount = True
                    Catch ex As Exception
                        ReportError(MyriadDatabaseCore6.My.Resources.SetupWizardResources.CreatingANewAccountInTheSecurityDatabaseErrorText, ex, False)
                        ExitMethod2(DebugMode.Problem, "couldn't create user account")
                        ' The close is started but not awaited, and the field is cleared straight
                        ' away, so FinishSetupAsync will not close it again.
                        Dim closeTask As Task = _DirectoryDatabase.CloseDatabaseAsync(True)
                        _DirectoryDatabase = Nothing
                        Return False
                    End Try

                Catch ex As Exception
                    ReportError(MyriadDatabaseCore6.My.Resources.SetupWizardResources.CreatingANewAccountInTheSecurityDatabaseErrorText, ex, False)
                    ExitMethod2(DebugMode.Problem, "directory failure")
                    _DirectoryDatabase = Nothing
                    Return False
                End Try
            End With

        End If


#End Region

#Region "Myriad Database"

        ' Playout settings are saved before any database work. If that save fails, nothing in
        ' either database is changed.
        If Not SavePlayoutSettings() Then
            Return False
        End If

        ' A database that is already open, for example from an earlier wizard step, is reused
        ' rather than reopened.
        If _MyriadDatabase Is Nothing Then
            If Not Await OpenMyriadDatabaseAsync() Then
                MessageBox.Show("The Myriad database could not be opened", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                ExitMethod2(DebugMode.Problem, "OpenMyriadDatabase failed")
                Return False
            End If
        End If

        ' When True, this selects full configuration of a new database. Otherwise only the shared
        ' profile is written.
        If IsNewDatabase Then

            With _MyriadDatabase.DatabaseSettings
                .Media.EnhanceAlbumTitleVisibility = EnhanceAlbumTitleVisibility
                .Media.EnablePerStationAttributes = PerStationAttributes
                .Scheduling.EnhancedMode = True

                ' With third-party scheduling, playout takes metadata from the source files (the
                ' two mode flags are combined with Or). External references must also be unique,
                ' and imported media is not permanently processed. Without it, all media data
                ' comes from the database.
                If ScheduleWithThirdParty Then
                    _MyriadDatabase.DatabaseSettings.Media.DatabasePlayoutMode = MyriadDatabaseCore6.DatabasePlayoutModeEnum.UseMetadataInSourceFiles Or MyriadDatabaseCore6.DatabasePlayoutModeEnum.AllowDynamicEditing
                    _MyriadDatabase.DatabaseSettings.Media.ExternalLinkedFilesLocation = MyriadCore6.ExternalLinkedFilesLocationEnum.UseDatabaseMap
                    _MyriadDatabase.DatabaseSettings.Media.AlwaysShowExternalReferenceOptions = True
                    _MyriadDatabase.DatabaseSettings.Media.ExternalReferencesMustBeUnique = True
                    _MyriadDatabase.DatabaseSettings.Media.PermanentlyProcessMediaDuringImport = False
                Else
                    _MyriadDatabase.DatabaseSettings.Media.DatabasePlayoutMode = MyriadDatabaseCore6.DatabasePlayoutModeEnum.UseDatabaseForAllMediaData
                End If
            End With

            ' The database settings are written before RunInitialDatabaseSetupAsync is called.
            Await DbCoreShared.WriteDatabaseSettingsAsync(_MyriadDatabase, _MyriadDatabase.DatabaseSettings)


            Try
                Dim setupParams As New InitialDatabaseSetupParams()
                ' Each categorisation choice maps to one song-category set. Case Else covers any
                ' remaining value by using the existing categories from _Music1DatabaseFilename.
                Select Case CategorisationSource
                    Case SetupWizardCategorisationSourceEnum.ImportFromExistingMyriadDatabase
                        setupParams.DefaultSongCategorySets = MyriadDatabase.DefaultSongCategorySets.ImportSongCategories
                    Case SetupWizardCategorisationSourceEnum.UseDefaultCategories
                        setupParams.DefaultSongCategorySets = MyriadDatabase.DefaultSongCategorySets.NoSongCategories
                    Case SetupWizardCategorisationSourceEnum.ImportFromNaturalMusic
                        setupParams.DefaultSongCategorySets = MyriadDatabase.DefaultSongCategorySets.ImportFromNaturalMusic
                        setupParams.ImportNaturalMusicConnectionString = _NaturalMusicConnectionStr
                    Case Else
                        setupParams.DefaultSongCategorySets = MyriadDatabase.DefaultSongCategorySets.UseExistingSongCategories
                        setupParams.ImportCategoriesDatabaseFilename = _Music1DatabaseFilename
                End Select

                ' A failure here, whether reported in the result or thrown, only produces a
                ' message, and setup carries on with the station settings.
                Dim result As BooleanResult = Await _MyriadDatabase.RunInitialDatabaseSetupAsync(setupParams)

                ' A Nothing result yields a Nothing message, and Nothing > "" is False, so no box
                ' is shown.
                If result?.FailOrExceptionMessage > "" Then
                    MessageBox.Show(result.FailOrExceptionMessage, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            Catch ex As Exception
                ReportError(MyriadDatabaseCore6.My.Resources.SetupWizardResources.RunningInitialDatabaseSetupText, ex, False)
            End Try


            'NOTE: this does not write to the database or create default records. It is just a process of filling default values in
            Await _MyriadDatabase.ScheduleStorage.CheckCreateDefaultsAsync(0, _ScheduleWithThirdParty Or IsScheduleProMode, False)

            ' The station 0 log's StationSettings are changed in memory and written back on the
            ' next step.
            Dim playoutLog As MyriadLog = _MyriadDatabase.GetSharedPlayoutLog(0, False)

            With playoutLog.StationSettings
                .AutoTrim.EnableTimeStretch = True  'By default, we are going to enable time stretch. The user can always change it later. If the engines they buy don't support it, then simply disable it in the database.
                .MainLogs.IsImportEnabled = Me.ImportMainLogs
                .Scheduling.ScheduleAdverts = Me.ScheduleAdverts 'NOTE: this ensures that the auto load function works (scheduled ads disabled, you can't auto load them)
                .AdvertLogs.IsImportEnabled = Me.ImportAdverts
                If EnhanceAlbumTitleVisibility Then
                    .Scheduling.UseAlbumSepWarningThreshold = True
                End If
            End With

            ' A failed write is shown to the user but does not make the method return False.
            Dim writeStationSettingsResult As BooleanResult = Await DbCoreShared.WriteStationSettingsAsync(_MyriadDatabase, playoutLog.StationSettings, True)
            If writeStationSettingsResult?.FailOrExceptionMessage > "" Then
                MessageBox.Show(String.Format(MyriadDatabaseCore6.My.Resources.SetupWizardResources.StationSettingsCouldNotBeSavedColonErrorText, writeStationSettingsResult.FailOrExceptionMessage), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            End If

            If ScheduleWithThirdParty Then

                'NOTE: if this is enabled, then we know it's safe to use this export object. The user verifies this by running
                'the path checker on _SetupWizardSolveSchedulingConflictControl.
                If SelectedStationExportSettings IsNot Nothing Then

                    ' Single-file exports get a description and one fixed folder, and that folder
                    ' is created. Other export types are written as they were configured.
                    If SelectedStationExportSettings.SupportedFeatures.HasFlag(StationExports.StationExportSupportedFeaturesFlags.CanOnlyExportOneFile) Then

                        'set the description to the type detected. This will be used to re-detect with exactly this type if this export type is chosen at runtime
                        SelectedStationExportSettings.Description = EnumFunctions.EnumDescription(SelectedStationExportSettings.ExportType)

                        'set the only location. If we are in a dual machine setup, this will be a UNC path to the server machine. This location will be setup by the server sharing the music library
                        SelectedStationExportSettings.LogFilesLocation.LocationType = LogFilesLocation.LocationTypeEnum.OnePath
                        SelectedStationExportSettings.LogFilesLocation.FirstFilePath = StationExportFolder

                        SharedMethods.CreateDirectory(StationExportFolder, False)

                    End If

                    ' The export is saved for every selected type, not only for single-file ones.
                    Dim writeResult As IntegerResult = Await _MyriadDatabase.WriteNewStationExportAsync(SelectedStationExportSettings)
                    If writeResult?.FailOrExceptionMessage > "" Then
                        MessageBox.Show(writeResult.FailOrExceptionMessage, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                End If

            End If

            ' Only the new-database branch closes the database here. In the other branch it stays
            ' open until FinishSetupAsync closes it.
            _MyriadDatabase.CloseDatabase()


            If ScheduleWithThirdParty Then
                ' The help page opens only after the database has been fully configured and
                ' closed.
                Helpers.ExecuteOpenHelpUrl("https://help.example/MSPost3rdImport")
            End If
#End Region

#Region "Shared Database"

        Else

            ' An existing database is left unchanged, and only the profile's data folder and SQL
            ' connection string are updated.
            Dim sharedProfile As New SharedSettings

            sharedProfile.LoadProfile(profileName, False, SharedSettings.LoadProfileReportingLevelFlags.None)

            With sharedProfile.FileLocations
                .Data = DataLocation
                .SqlConnectionSettings.ConnectionString = SQLConnectionSettings.ConnectionString
                .SqlConnectionSettings.ValidateConnectionString()
            End With

            ' A failed save only warns, so the method still returns True.
            If Not sharedProfile.SaveProfile Then
                MessageBox.Show(MyriadDatabaseCore6.My.Resources.SetupWizardResources.FileAndDatabaseLocationsCouldNotBeSavedErrorText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            End If


#End Region

        End If

        ' True means the blocking steps succeeded, even if some warnings were shown along the way.
        Return True

    End Function

    ''' <summary>
    ''' Called when the wizard ends. Closing is guarded, so it is harmless whether or not either
    ''' database was opened.
    ''' </summary>
    Private Async Function FinishSetupAsync() As Task

        ' The metrics choice is persisted only when setup completed. TrackMetrics still runs
        ' either way.
        If _SetupComplete Then
            With Common6.Metrics.Settings
                .IsEnabled = If(IsMetricsEnabled, MetricsSettings.IsEnabledEnum.Enabled, MetricsSettings.IsEnabledEnum.Disabled)
                ' The setting's scope decides the registry hive: HKEY_LOCAL_MACHINE for a
                ' machine-wide setting, otherwise HKEY_CURRENT_USER.
                If .IsLocalMachineSetting Then
                    BRRegistry.WriteDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Metrics", "IsEnabled", .IsEnabled, -1L)
                Else
                    BRRegistry.WriteDWord(BRRegistry.HiveConstants.HKEY_CURRENT_USER, "SOFTWARE\GaldeLio\Metrics", "IsEnabled", .IsEnabled, -1L)
                End If
            End With
        End If

        ' The null-conditional call skips the close when the Myriad database was never opened.
        _MyriadDatabase?.CloseDatabase()

        If _DirectoryDatabase IsNot Nothing Then
            ' Unlike the failure path in WriteFinalOptionsAsync, this close is awaited before
            ' metrics are tracked.
            Await _DirectoryDatabase.CloseDatabaseAsync(True)
        End If

        TrackMetrics()

    End Function

#End Region

End Class

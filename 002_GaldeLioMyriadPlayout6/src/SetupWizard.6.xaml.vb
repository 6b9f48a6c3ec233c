' Runs the setup wizard's page-leave step, deciding whether the wizard may move on from the
' current page and which page comes next. Going forward, a first pass checks the current page and
' does its work: message prompts, settings import, LocalDB detection or install, database checks,
' and test reads of categorisation sources. Any failure sets args.Cancel. Only if that pass leaves
' Cancel clear does a second pass pick args.DestinationPage from shared wizard state such as
' SetupType, SelectedDatabase, IsNewDatabase, HasLicense and _StationEnablerCodeInfo. Going back
' there is no checking, only routing.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Dispatcher
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6.DatabaseIntegrityChecks
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Backup
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Lawo
Imports Microsoft.Win32
Imports Telerik.Windows.Controls
Imports GaldeLio.MyriadMediaEngineCore6.UI

Partial Friend Class SetupWizard
    Inherits Window

    ''' <summary>
    ''' Reports its outcome only through args: setting Cancel keeps the wizard on the current page,
    ''' and DestinationPage names the page to show next. Pages with no matching Case leave
    ''' DestinationPage as the caller set it. Most failures in the async work are caught, reported
    ''' with ReportError and turned into a cancel rather than passed to the caller.
    ''' </summary>
    Private Async Function OnLeavingPageAsync(ByVal args As WizardNavigationArgs) As Task

        If args.IsForward Then
            ' First forward pass: check input and do each page's work before any routing happens.
            Select Case CurrentPage.PageType
                Case SetupWizardPageEnum.OptOutOfMetrics
                    ' The prompt appears only when metrics are off. Cancel keeps the user on the
                    ' page, Yes turns metrics on, and No moves on with metrics still off.
                    If Not IsMetricsEnabled Then
                        Dim result As MessageBoxResult = MessageBox.Show(SetupWizardResources.EnablingUsToCollectAnonymousUsageInfoQuestionText, GetApplicationTitle(), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                        If result = MessageBoxResult.Cancel Then
                            args.Cancel = True
                        Else
                            If result = MessageBoxResult.Yes Then
                                IsMetricsEnabled = True
                            End If
                        End If
                    End If


                Case SetupWizardPageEnum.ImportDBOptionsV4Settings
                    If ImportFileLocations Then
                        ' No is the default button, so dismissing the question with Enter cancels.
                        ' Exit Select then skips the import below.
                        If MessageBox.Show(SetupWizardResources.AreYouSureYouWantToImportMyriadV4sFileLocationsQuestionText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                            args.Cancel = True
                            Exit Select
                        End If
                    End If

                    ' The import runs whether or not file locations were chosen. A False result
                    ' from DoImportSettings keeps the user on the page.
                    Using New WaitCursor
                        Dim success = DoImportSettings()
                        args.Cancel = Not success
                    End Using

                Case SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFiles
                    ' With a manual location, DataLocation must not be blank. Otherwise only the
                    ' drive selection is checked, and the current DataLocation is used as-is by
                    ' the directory creation below.
                    If QuickSetupUseManualLocation Then
                        If String.IsNullOrWhiteSpace(DataLocation) Then
                            MessageBox.Show(SetupWizardResources.YouMustEnterTheFileLocationToStoreYourMyriadFilesInText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            args.Cancel = True
                            Exit Select
                        End If
                    ElseIf SelectedLocalDrive Is Nothing Then
                        MessageBox.Show(SetupWizardResources.YouMustChooseWhichDriveToStoreYourMyriadFilesOnText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        args.Cancel = True
                        Exit Select
                    End If

                    ' The data folder must exist before any database work. If it cannot be
                    ' created, the page is cancelled before a LocalDB check or a database check is
                    ' tried.
                    If Not SharedMethods.CreateDirectory(DataLocation, False) Then
                        args.Cancel = True
                        Exit Select
                    End If

                    Dim databaseType As QuickSetupDatabaseTypeEnum = QuickSetupDatabaseType

                    ' LocalDB path: look for an existing LocalDB engine, install it if needed,
                    ' then run the same database checks as the other branch.
                    If databaseType = QuickSetupDatabaseTypeEnum.InstallLocalDB Then
                        IsBusy = True

                        ' _Progress is the model for the progress window below. The connection
                        ' test reports into its last action, which here is the single "checking
                        ' for LocalDB" action added just after.
                        _Progress = New ProgressClass
                        With _Progress
                            .MultiLineCaption = SetupWizardResources.MyriadDatabaseStorageText
                            .MultiLine = True
                            .ShowSuccess = True

                            .AddAction(SetupWizardResources.CheckingForMicrosoftLocalDBEngineText)
                        End With

                        Dim progressWin As New ProgressBarWindow(_Progress) With {.Owner = Me}
                        HelperWpf.CenterOverElement(progressWin, Me)
                        progressWin.Show()

                        Try

                            Dim success As Boolean = False

                            ' The LocalDB instance name depends on whether the operating system is
                            ' 64-bit. The connection test that follows uses SQLConnectionSettings
                            ' as set here.
                            If Environment.Is64BitOperatingSystem Then
                                SQLConnectionSettings = New SqlConnectionSettings With {.ServerNameInstance = "(LocalDb)\MSSQLLocalDB"}
                            Else
                                SQLConnectionSettings = New SqlConnectionSettings With {.ServerNameInstance = "(LocalDb)\v11.0"}
                            End If

                            ' A successful test means a usable LocalDB is already present, so no
                            ' install is needed.
                            success = Await TestDBConnectionWithProgressAsync(_Progress.Actions.LastOrDefault, 0.5, True)

                            _Progress.CurrentActionProgress = 100.0
                            ' IIf returns Object, so CInt turns the chosen SuccessEnum value into
                            ' the integer that CurrentActionSuccess stores. A failed test shows as
                            ' failed even if the install below later succeeds.
                            _Progress.CurrentActionSuccess = CInt(IIf(success, ProgressItem.SuccessEnum.ActionSuccessful, ProgressItem.SuccessEnum.ActionFailed))

                            ' The install runs only when the connection test failed. Its result
                            ' then replaces success.
                            If Not success Then
                                success = Await InstallLocalDbAsync()
                            End If

                            ' The progress window is closed and released before the database
                            ' checks run. The Finally block closes it only if it is still open,
                            ' because the reference was set to Nothing here.
                            If success Then
                                _Progress = Nothing

                                If Not progressWin Is Nothing Then
                                    progressWin.Close()
                                    progressWin = Nothing
                                End If

                                Dim result As Boolean = Await DoDatabaseChecksAsync()
                                args.Cancel = Not result
                            Else
                                args.Cancel = True
                            End If
                        Catch ex As Exception
                            ' Any exception during the test, install or checks is reported and
                            ' cancels the page. Finally still tears down the progress window.
                            ReportError(SetupWizardResources.DownloadingAndInstallingMicrosoftLocalDBErrorText, ex, False)
                            args.Cancel = True
                        Finally
                            _Progress = Nothing

                            If Not progressWin Is Nothing Then
                                progressWin.Close()
                                progressWin = Nothing
                            End If
                        End Try
                    Else
                        ' Other database types skip LocalDB entirely and only run the database
                        ' checks. IsBusy stays True until the reset after this Select.
                        IsBusy = True

                        Try
                            Dim result As Boolean = Await DoDatabaseChecksAsync()
                            args.Cancel = Not result
                        Catch ex As Exception
                            ReportError(SetupWizardResources.CarryingOutChecksOnTheDatabaseConfigurationErrorText, ex, False)
                            args.Cancel = True
                        End Try
                    End If

                Case SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine
                    ' A blank or whitespace-only location stops the page before any folder is
                    ' created.
                    If String.IsNullOrWhiteSpace(DataLocation) Then
                        MessageBox.Show(SetupWizardResources.YouMustChooseTheFileLocationForYourMyriadDataFilesText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        args.Cancel = True
                    Else
                        ' Must ensure that our directories exist before continuing, and check if any databases exist at this location
                        ' We don't support more than one database at a particular file location

                        IsBusy = True

                        Try
                            ' Exit Select inside the Try leaves the whole Select. The IsBusy reset
                            ' after the Select still runs.
                            If Not SharedMethods.CreateDirectory(DataLocation, False) Then
                                args.Cancel = True
                                Exit Select
                            End If

                            IsBusy = True

                            ' We cannot connect to the database if directories do not yet exist
                            Dim result As Boolean = Await DoDatabaseChecksAsync()
                            ' DoDatabaseChecksAsync decides if the wizard may proceed. Its result
                            ' is also what the routing below depends on, through SelectedDatabase.
                            args.Cancel = Not result
                        Catch ex As Exception
                            ReportError(SetupWizardResources.CheckingTheFileAndDatabaseLocationsErrorText, ex, False)
                            args.Cancel = True

                        End Try

                    End If

                Case SetupWizardPageEnum.ChooseStationDatabaseName
                    ' An empty name is rejected before it is sanitised.
                    If String.IsNullOrWhiteSpace(StationDatabaseName) Then
                        MessageBox.Show(SetupWizardResources.MustEnterANameForYourStationDatabaseText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        args.Cancel = True
                    Else
                        ' The name is sanitised for file use and its spaces are removed. The
                        ' result is the name used for the reserved-name check, the emptiness check
                        ' and the existing-database lookup; the typed text is used only in the
                        ' reserved-name message.
                        Dim stationName As String = SanitiseFilename(StationDatabaseName, "").Replace(" ", "").Trim

                        ' The match is case-insensitive, so "directorysql" is rejected just like
                        ' "DirectorySQL".
                        If stationName.Equals("DirectorySQL", StringComparison.InvariantCultureIgnoreCase) Then
                            MessageBox.Show(String.Format(SetupWizardResources.CannotUseNameValueAsItIsReservedText, StationDatabaseName), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            args.Cancel = True
                            Exit Select
                        End If

                        ' A name made only of characters that sanitising removes becomes empty
                        ' here, even though the typed text was not blank.
                        If String.IsNullOrWhiteSpace(stationName) Then
                            MessageBox.Show(SetupWizardResources.MustEnterSomeValidLettersForYourStationNameText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            args.Cancel = True
                        Else
                            IsBusy = True

                            ' We check here if user has chosen to connect to already existing database
                            ' that they do not try to recreate.
                            Using createCheck As SqlConnection = Await SQLConnectionSettings.GetDatabaseConnectionAsync(stationName, True)
                                ' A non-Nothing connection means a database with the sanitised
                                ' name can already be opened. A new one is not created over it,
                                ' and the user must pick another name.
                                If Not createCheck Is Nothing Then
                                    MessageBox.Show(String.Format(SetupWizardResources.AlreadyADatabaseCalledValueNeedToAlterStationNameText, stationName), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                    args.Cancel = True
                                End If
                            End Using
                        End If
                    End If

                Case SetupWizardPageEnum.ChooseStationExportSettings
                    ' If no export format is selected, the MyriadLegacy entry is used when one is
                    ' available. If none is available, the selection stays Nothing.
                    If SelectedStationExportSettings Is Nothing Then
                        SelectedStationExportSettings = AvailableStationExportSettings.FirstOrDefault(Function(settings) settings.ExportType = StationExportTypeEnum.MyriadLegacy)
                    End If

                    ' Only a null or empty folder is rejected. A whitespace-only folder passes
                    ' this check.
                    If String.IsNullOrEmpty(StationExportFolder) Then
                        MessageBox.Show(SetupWizardResources.YouMustEnterFolderToExportYourScheduledLogfilesToText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        args.Cancel = True
                    End If

                Case SetupWizardPageEnum.ReadCategorisationPleaseWait

                    ' Leaving this page depends on whether the chosen categorisation source can
                    ' actually be read. Other source values pass without a check.
                    If CategorisationSource = SetupWizardCategorisationSourceEnum.Music1Database Then
                        Dim fileDlog As New OpenFileDialog With {.Title = "Select the Music1 (.m1) database file to import from",
                                                                 .Filter = "Music1 files (*.m1)|*.m1",
                                                                 .CheckFileExists = True,
                                                                 .CheckPathExists = True,
                                                                 .Multiselect = False}

                        ' ShowDialog returns a nullable Boolean, so both False and Nothing count
                        ' as the user backing out.
                        If fileDlog.ShowDialog(Me) <> True Then
                            args.Cancel = True
                            Exit Select
                        End If

                        ' The chosen .m1 file is opened and its categories are read as a test.
                        Dim db As New GaldeLio.MyriadDatabaseCore6.Music1Database(True) With {.OriginalDatabaseFile = fileDlog.FileName}

                        Try
                            ' The categories are not kept. The read only proves the file is
                            ' usable, and only then is the file name stored for later use.
                            Dim cats As List(Of StationAttribute) = Await db.ReadCategoriesAsync(Nothing)

                            ' If we make it to this point then we've successfully read the categories ok
                            _Music1DatabaseFilename = fileDlog.FileName
                        Catch ex As Exception
                            ReportError(SetupWizardResources.TestReadingInformationFromM1DatabsaeText, ex, False, False)
                            args.Cancel = True
                            ' Return leaves the method at once, skipping the IsBusy reset and the
                            ' routing. Finally still cleans up the database object first.
                            Return
                        Finally
                            db.Cleanup()
                            db = Nothing
                        End Try
                    ElseIf CategorisationSource = SetupWizardCategorisationSourceEnum.NaturalMusic Then
                        ' Browsing for the NaturalMusic database must report success, or the page
                        ' is cancelled.
                        If Await BrowseForNaturalMusicDatabaseAsync() = False Then
                            args.Cancel = True
                        End If
                    End If

            End Select

            ' Busy state is cleared after the first pass no matter how it ended, including the
            ' cancelled cases that used Exit Select.
            IsBusy = False

            ' A cancel from the first pass means no destination is chosen and the wizard stays
            ' put.
            If args.Cancel Then
                Return
            End If

            ' Second forward pass: choose the next page from the current page and the state
            ' gathered so far.
            Select Case CurrentPage.PageType
                Case SetupWizardPageEnum.Welcome
                    ' Without a licence the user goes to the licence page first. That page later
                    ' forwards to OptOutOfMetrics.
                    If HasLicense Then
                        args.DestinationPage = SetupWizardPageEnum.OptOutOfMetrics
                    Else
                        args.DestinationPage = SetupWizardPageEnum.QuickSetupDesktopLicense
                    End If

                Case SetupWizardPageEnum.OptOutOfMetrics
                    ' The setup type picks the branch. A value not listed here leaves
                    ' DestinationPage unchanged.
                    Select Case SetupType
                        Case SetupWizardSetupTypeEnum.ImportFromMyriadV4
                            args.DestinationPage = SetupWizardPageEnum.ImportDBOptionsV4Settings
                        Case SetupWizardSetupTypeEnum.QuickSetup
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFiles
                        Case SetupWizardSetupTypeEnum.ChooseDatabaseSettings
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine
                    End Select

                Case SetupWizardPageEnum.ImportDBOptionsV4Settings
                    args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine

                Case SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFiles
                    ' When the database checks selected an existing database there is nothing to
                    ' name, so naming is skipped.
                    If SelectedDatabase Is Nothing Then
                        args.DestinationPage = SetupWizardPageEnum.ChooseStationDatabaseName
                    Else
                        args.DestinationPage = SetupWizardPageEnum.MusicSchedulingMethod
                    End If

                Case SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine
                    If SelectedDatabase Is Nothing Then
                        args.DestinationPage = SetupWizardPageEnum.ChooseStationDatabaseName
                    Else
                        args.DestinationPage = SetupWizardPageEnum.MusicSchedulingMethod
                    End If

                Case SetupWizardPageEnum.MusicSchedulingMethod
                    ' An existing database goes straight to CreatingDatabase whatever the licence.
                    ' A new one goes to the playout scheduling choice if licensed, or to naming if
                    ' not.
                    If HasLicense Then
                        If IsNewDatabase Then
                            args.DestinationPage = SetupWizardPageEnum.MyriadPlayoutScheduleWithMyriadPlayoutOP
                        Else
                            args.DestinationPage = SetupWizardPageEnum.CreatingDatabase
                        End If
                    Else
                        If IsNewDatabase Then
                            args.DestinationPage = SetupWizardPageEnum.ChooseStationDatabaseName
                        Else
                            args.DestinationPage = SetupWizardPageEnum.CreatingDatabase
                        End If
                    End If

                Case SetupWizardPageEnum.ChooseStationDatabaseName
                    args.DestinationPage = SetupWizardPageEnum.StationDatabaseSummary

                Case SetupWizardPageEnum.QuickSetupDesktopLicense
                    ' For the schedule app, the licence page cannot be passed without an
                    ' authenticated licence. The user is asked to make contact instead.
                    If IsCurrentAppMyriadSchedule AndAlso Not LicenseManager.HasAuthenticatedLicense Then
                        args.Cancel = True
                        PromptToContact()
                    Else
                        args.DestinationPage = SetupWizardPageEnum.OptOutOfMetrics
                    End If

                Case SetupWizardPageEnum.MyriadPlayoutScheduleWithMyriadPlayoutOP
                    If IsCurrentAppMyriadSchedule Then
                        ' The schedule app cannot route on without station enabler information, so
                        ' it cancels and asks the user to make contact.
                        If _StationEnablerCodeInfo Is Nothing Then
                            args.Cancel = True
                            PromptToContact()
                        Else
                            ' The third-party choice page is shown only when both database modes
                            ' are enabled. Otherwise the wizard goes straight to export settings.
                            If _StationEnablerCodeInfo.MyriadDatabaseModeThirdPartyAvailable AndAlso _StationEnablerCodeInfo.MyriadDatabaseModeMyriadAvailable Then
                                args.DestinationPage = SetupWizardPageEnum.MyriadPlayoutScheduleWithThirdPartyOP
                            Else
                                args.DestinationPage = SetupWizardPageEnum.ChooseStationExportSettings

                            End If
                        End If

                    Else
                        args.DestinationPage = SetupWizardPageEnum.ReadCategorisationPleaseWait

                    End If

                Case SetupWizardPageEnum.MyriadPlayoutScheduleWithThirdPartyOP
                    ' For an existing database, the scheduling choice leads straight to creation.
                    ' For a new one, it decides between reading categorisation and setting up
                    ' exports.
                    If IsNewDatabase Then
                        If ScheduleWithMyriadPlayout Then
                            args.DestinationPage = SetupWizardPageEnum.ReadCategorisationPleaseWait
                        Else
                            args.DestinationPage = SetupWizardPageEnum.ChooseStationExportSettings
                        End If
                    Else
                        args.DestinationPage = SetupWizardPageEnum.CreatingDatabase
                    End If

                Case SetupWizardPageEnum.ChooseStationExportSettings
                    args.DestinationPage = SetupWizardPageEnum.ReadCategorisationPleaseWait

                Case SetupWizardPageEnum.ReadCategorisationPleaseWait
                    args.DestinationPage = SetupWizardPageEnum.DatabasePasswordProtection

                Case SetupWizardPageEnum.DatabasePasswordProtection
                    args.DestinationPage = SetupWizardPageEnum.CreatingDatabase

                Case SetupWizardPageEnum.CreatingDatabase

                    ' WriteFinalOptionsAsync is given args and performs the final write. Only when
                    ' it reports success does the wizard leave the creating page.
                    IsBusy = True
                    Using New WaitCursor
                        If Await WriteFinalOptionsAsync(args) Then
                            ' After a successful write, the page shown next depends on which
                            ' application is running.
                            If IsCurrentAppMyriadSchedule Then
                                args.DestinationPage = SetupWizardPageEnum.CurrentlySetupDatabaseAlreadyChanged
                            Else
                                args.DestinationPage = SetupWizardPageEnum.SelectCurrentlySetupDatabase
                            End If
                        Else
                            args.Cancel = True
                        End If
                    End Using
                    IsBusy = False

            End Select
        Else
            ' Backward routing: no checks, only the page to return to. Each case mirrors the
            ' matching forward step, so back returns to the page that led here.
            Select Case CurrentPage.PageType
                Case SetupWizardPageEnum.OptOutOfMetrics
                    args.DestinationPage = SetupWizardPageEnum.QuickSetupDesktopLicense

                Case SetupWizardPageEnum.ImportDBOptionsV4Settings
                    args.DestinationPage = SetupWizardPageEnum.OptOutOfMetrics

                Case SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFiles
                    args.DestinationPage = SetupWizardPageEnum.OptOutOfMetrics

                Case SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine
                    ' Only an import setup came here from the import page. Other setup types came
                    ' from OptOutOfMetrics.
                    If SetupType = SetupWizardSetupTypeEnum.ImportFromMyriadV4 Then
                        args.DestinationPage = SetupWizardPageEnum.ImportDBOptionsV4Settings
                    Else
                        args.DestinationPage = SetupWizardPageEnum.OptOutOfMetrics
                    End If

                Case SetupWizardPageEnum.MusicSchedulingMethod
                    Select Case SetupType
                        Case SetupWizardSetupTypeEnum.ImportFromMyriadV4
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine
                        Case SetupWizardSetupTypeEnum.ChooseDatabaseSettings
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine
                        Case SetupWizardSetupTypeEnum.QuickSetup
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFiles
                    End Select

                Case SetupWizardPageEnum.ChooseStationDatabaseName
                    ' An existing database means the naming page was reached from the scheduling
                    ' method page. Otherwise it was reached from whichever location page fits the
                    ' setup type.
                    If SelectedDatabase Is Nothing Then
                        If SetupType = SetupWizardSetupTypeEnum.QuickSetup Then
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFiles
                        Else
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine
                        End If
                    Else
                        args.DestinationPage = SetupWizardPageEnum.MusicSchedulingMethod
                    End If

                Case SetupWizardPageEnum.StationDatabaseSummary
                    args.DestinationPage = SetupWizardPageEnum.MusicSchedulingMethod

                Case SetupWizardPageEnum.QuickSetupDesktopLicense
                    args.DestinationPage = SetupWizardPageEnum.Welcome

                Case SetupWizardPageEnum.MyriadPlayoutScheduleWithMyriadPlayoutOP
                    ' Mirrors the forward routing. A new database came through a location page,
                    ' and an existing one through the scheduling method page.
                    If SelectedDatabase Is Nothing Then
                        If SetupType = SetupWizardSetupTypeEnum.QuickSetup Then
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFiles
                        Else
                            args.DestinationPage = SetupWizardPageEnum.DatabaseLocationChooseFileLocationForNewFilesThisMachine
                        End If
                    Else
                        args.DestinationPage = SetupWizardPageEnum.MusicSchedulingMethod
                    End If

                Case SetupWizardPageEnum.MyriadPlayoutScheduleWithThirdPartyOP
                    args.DestinationPage = SetupWizardPageEnum.MyriadPlayoutScheduleWithMyriadPlayoutOP

                Case SetupWizardPageEnum.ReadCategorisationPleaseWait
                    ' For the schedule app, back goes to the page that led here. That is export
                    ' settings for third-party scheduling, the third-party choice when both modes
                    ' are enabled, or otherwise the playout scheduling page.
                    If IsCurrentAppMyriadSchedule Then
                        If ScheduleWithThirdParty Then
                            args.DestinationPage = SetupWizardPageEnum.ChooseStationExportSettings
                        ElseIf _StationEnablerCodeInfo.MyriadDatabaseModeThirdPartyAvailable AndAlso _StationEnablerCodeInfo.MyriadDatabaseModeMyriadAvailable Then
                            args.DestinationPage = SetupWizardPageEnum.MyriadPlayoutScheduleWithThirdPartyOP
                        Else
                            args.DestinationPage = SetupWizardPageEnum.MyriadPlayoutScheduleWithMyriadPlayoutOP
                        End If
                    Else
                        args.DestinationPage = SetupWizardPageEnum.MyriadPlayoutScheduleWithMyriadPlayoutOP
                    End If

                Case SetupWizardPageEnum.ChooseStationExportSettings
                    ' The same both-modes test as the forward route decides which scheduling page
                    ' sits before export settings.
                    If _StationEnablerCodeInfo.MyriadDatabaseModeThirdPartyAvailable AndAlso _StationEnablerCodeInfo.MyriadDatabaseModeMyriadAvailable Then
                        args.DestinationPage = SetupWizardPageEnum.MyriadPlayoutScheduleWithThirdPartyOP
                    Else
                        args.DestinationPage = SetupWizardPageEnum.MyriadPlayoutScheduleWithMyriadPlayoutOP
                    End If

                Case SetupWizardPageEnum.DatabasePasswordProtection
                    args.DestinationPage = SetupWizardPageEnum.ReadCategorisationPleaseWait

                Case SetupWizardPageEnum.CreatingDatabase
                    ' A new database reached creation through password protection. An existing one
                    ' came straight from the scheduling method page.
                    If IsNewDatabase Then
                        args.DestinationPage = SetupWizardPageEnum.DatabasePasswordProtection
                    Else
                        args.DestinationPage = SetupWizardPageEnum.MusicSchedulingMethod
                    End If

            End Select
        End If


    End Function

End Class

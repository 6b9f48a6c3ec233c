' Partial code of the setup wizard window: it loads existing profile settings to preselect the
' wizard's options, imports legacy settings, saves playout options and reports completion metrics.
' LoadSettings is the hub: the Loaded handler calls it with UI initialisation, and
' DoImportSettings calls it again without it to refresh bound values after saving. Properties
' raise NotifyPropertyChanged so bound controls update, and the import flags jointly drive
' NextIsEnabled. A WebClient's download events feed the shared _Progress object, and the Finish
' and Cancel buttons end the dialog through DialogResult.
Imports System.Net
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.ViewModel
Imports Microsoft.Win32
Imports Prism.Commands

Partial Friend Class SetupWizard
    Inherits Window

#Region "SetupWizard"

#Region "SetupProgress"
    ''' <summary>
    ''' Asks the user whether to open the contact page
    ''' </summary>
    Private Sub PromptToContact()
        ' Yes is the default button, so pressing Enter accepts the offer to open the contact page.
        Dim messageBoxResult As MessageBoxResult =
        MessageBox.Show(My.Resources.SetupWizardResources.MyriadScheduleRequiresLicenseAndStationEnablerContactPageQuestionText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)
        If messageBoxResult = MessageBoxResult.Yes Then
            ' The page is opened only on an explicit Yes; No or closing the box does nothing.
            Helpers.OpenUrlCommand.Execute("http://support.example/contact")
        End If
    End Sub

    ''' <summary>
    ''' Reports on the progress of all the tasks involved in setting up
    ''' </summary>
    Public Property SetupProgressActions As ProgressClass
        Get
            Return _SetupProgressActions
        End Get
        Set(ByVal value As ProgressClass)
            ' The first assignment always stores the value and notifies, because there is no
            ' current object to compare against; after that, only a value that is not Equal
            ' replaces it.
            If _SetupProgressActions Is Nothing OrElse _SetupProgressActions.Equals(value) = False Then
                _SetupProgressActions = value
                NotifyPropertyChanged("SetupProgressActions")
            End If
        End Set
    End Property


    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to whatever WebClient is assigned here, so
    ''' assigning a new instance moves both handlers to it.
    ''' </summary>
    Private WithEvents _WebClient As WebClient

    ''' <summary>
    ''' Handles the DownloadFileCompleted event of the _WebClient control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.ComponentModel.AsyncCompletedEventArgs"/> instance containing the event data.</param>
    Private Sub _WebClient_DownloadFileCompleted(ByVal sender As Object,
                                                 ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles _WebClient.DownloadFileCompleted
        ' The action counts as successful only when the download ended with no error and was not
        ' cancelled; either condition alone marks it as an error.
        _Progress.CurrentActionSuccess = IIf(e.Error Is Nothing AndAlso Not e.Cancelled, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Error)
    End Sub

    ''' <summary>
    ''' Handles the DownloadProgressChanged event of the _WebClient control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Net.DownloadProgressChangedEventArgs"/> instance containing the event data.</param>
    Private Sub _WebClient_DownloadProgressChanged(ByVal sender As Object,
                                                   ByVal e As DownloadProgressChangedEventArgs) _
        Handles _WebClient.DownloadProgressChanged
        ' Both byte counts are Long values converted to Double so the division below is fractional
        ' rather than integer.
        Dim bytesIn As Double = Double.Parse(e.BytesReceived.ToString())
        Dim totalBytes As Double = Double.Parse(e.TotalBytesToReceive.ToString())
        ' For example, 512 bytes received of 2048 gives 512 / 2048 * 100 = 25.
        Dim percentage As Double = bytesIn / totalBytes * 100
        ' Truncation drops the fraction instead of rounding, so 33.9 percent is reported as 33.
        _Progress.CurrentActionProgress = Integer.Parse(Math.Truncate(percentage).ToString())
    End Sub

#End Region

#Region "Quick Setup"

    ''' <summary>
    ''' Gets or sets the quick setup database type.
    ''' </summary>
    Public Property QuickSetupDatabaseType As QuickSetupDatabaseTypeEnum
        Get
            Return _QuickSetupDatabaseType
        End Get
        Set(ByVal value As QuickSetupDatabaseTypeEnum)
            ' Notifications are raised only on a real change, which avoids needless UI refreshes
            ' when the same type is assigned again.
            If _QuickSetupDatabaseType.Equals(value) = False Then
                _QuickSetupDatabaseType = value
                NotifyPropertyChanged("QuickSetupDatabaseType")
                ' QuickSetupDatabaseLocation is derived from this type, so bound text showing the
                ' location must be told to re-read it as well.
                NotifyPropertyChanged("QuickSetupDatabaseLocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the quick setup database location.
    ''' </summary>
    Public ReadOnly Property QuickSetupDatabaseLocation As String
        Get
            ' Maps each database type to its display text; any value not listed falls to the
            ' general unknown text.
            Select Case _QuickSetupDatabaseType
                Case QuickSetupDatabaseTypeEnum.Checking
                    Return My.Resources.SetupWizardResources.CheckingParenthesesEllipsisText
                Case QuickSetupDatabaseTypeEnum.InstallLocalDB
                    Return My.Resources.SetupWizardResources.LocalDBWillBeAutomaticallyDownloadedAndInstalledParenthesesText
                Case QuickSetupDatabaseTypeEnum.ExistingLocalDBInstance
                    Return My.Resources.SetupWizardResources.MyriadWillUseTheDetectedLocalDBInstanceParenthesesText
                Case QuickSetupDatabaseTypeEnum.MSSQL
                    Return My.Resources.SetupWizardResources.MyriadWillUseTheDetectedSQLServerInstanceParenthesesText
                Case Else
                    Return My.Resources.GeneralResources.UnknownParenthesesText
            End Select
        End Get
    End Property
#End Region

#Region "ImportSettings"

    Public Property ImportAudioSettings As Boolean
        Get
            Return _ImportAudioSettings
        End Get
        Set(ByVal value As Boolean)
            If _ImportAudioSettings.Equals(value) = False Then
                _ImportAudioSettings = value
                NotifyPropertyChanged("ImportAudioSettings")
                ' Next is enabled only while at least one of the four import options is ticked, so
                ' clearing the last ticked box disables Next; the same expression is repeated in
                ' each of the four setters.
                NextIsEnabled = ImportApplicationSettings OrElse ImportFileLocations OrElse ImportSQLSettings OrElse ImportAudioSettings
            End If

        End Set
    End Property

    Public Property ImportSQLSettings As Boolean
        Get
            Return _ImportSQLSettings
        End Get
        Set(ByVal value As Boolean)
            If _ImportSQLSettings.Equals(value) = False Then
                _ImportSQLSettings = value
                NotifyPropertyChanged("ImportSQLSettings")
                NextIsEnabled = ImportApplicationSettings OrElse ImportFileLocations OrElse ImportSQLSettings OrElse ImportAudioSettings
            End If

        End Set
    End Property

    Public Property ImportFileLocations As Boolean
        Get
            Return _ImportFileLocations
        End Get
        Set(ByVal value As Boolean)
            If _ImportFileLocations.Equals(value) = False Then
                _ImportFileLocations = value
                NotifyPropertyChanged("ImportFileLocations")
                NextIsEnabled = ImportApplicationSettings OrElse ImportFileLocations OrElse ImportSQLSettings OrElse ImportAudioSettings
            End If

        End Set
    End Property

    Public Property ImportApplicationSettings As Boolean
        Get
            Return _ImportApplicationSettings
        End Get

        Set(ByVal value As Boolean)
            If _ImportApplicationSettings.Equals(value) = False Then
                _ImportApplicationSettings = value
                NotifyPropertyChanged("ImportApplicationSettings")
                NextIsEnabled = ImportApplicationSettings OrElse ImportFileLocations OrElse ImportSQLSettings OrElse
                                ImportAudioSettings
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read by TrackMetrics to choose which setup-type properties it reports, and set to Normal
    ''' when a data location is given on the command line.
    ''' </summary>
    Public Property SetupType As SetupWizardSetupTypeEnum
        Get
            Return _SetupType
        End Get
        Set(ByVal value As SetupWizardSetupTypeEnum)
            If _SetupType.Equals(value) = False Then
                _SetupType = value
                NotifyPropertyChanged("SetupType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Imports the settings.
    ''' </summary>
    ''' <returns>
    ''' </returns>
    Public Function DoImportSettings() As Boolean
        ' Each category chosen for import follows the same pattern: load the current profile,
        ' overlay the legacy profile on it, then save it back.
        EnterMethod2()
        Dim profileName As String = Application.ProfileName

        If ImportAudioSettings Then
            Dim audioSettingsTemp As New GaldeLio.MyriadMediaEngineCore6.MediaEngineSettings()
            audioSettingsTemp.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, profileName, "", True)
            ' On a legacy load failure the method warns and returns False at once, so categories
            ' processed earlier stay saved and later ones are not attempted.
            If audioSettingsTemp.LoadLegacyProfile(profileName, False) = False Then
                MessageBox.Show(My.Resources.SetupWizardResources.AudioSettingsCouldNotBeLoadedText,
                                GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If
            ' Saving writes the merged values into the current profile; the temporary object is
            ' then released.
            audioSettingsTemp.SaveProfile()
            audioSettingsTemp = Nothing
        End If

        ' Application settings are handled in the same way as audio settings, with their own
        ' warning if the legacy profile cannot be read.
        If ImportApplicationSettings Then
            ' Load App Settings TEMP
            Dim pAppSettingsTemp As New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout)
            pAppSettingsTemp.LoadProfile(profileName, Not IsCurrentAppMyriadSchedule)
            If pAppSettingsTemp.LoadLegacyProfile(profileName) = False Then
                MessageBox.Show(My.Resources.SetupWizardResources.MyriadPlayoutV4ProgramSettingsCouldNotBeLoadedText,
                                GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If
            pAppSettingsTemp.SaveProfile()
            pAppSettingsTemp = Nothing
        End If

        ' Both remaining options touch the shared settings, so they share one load and one save.
        If ImportSQLSettings Or ImportFileLocations Then
            ' Save Shared Settings
            Dim sharedSettingsTemp As New GaldeLio.MyriadDatabaseCore6.SharedSettings()
            ' This copy holds the current shared settings and is the one saved, so only the fields
            ' copied into it below change.
            sharedSettingsTemp.LoadProfile(profileName, False, GaldeLio.MyriadDatabaseCore6.
                                           SharedSettings.LoadProfileReportingLevelFlags.None)

            ' Load Shared Settings TEMP
            Dim sharedSettingsV4Temp As New GaldeLio.MyriadDatabaseCore6.SharedSettings()
            ' A second copy of the same profile receives the legacy values and serves only as a
            ' source to copy from.
            sharedSettingsV4Temp.LoadProfile(profileName, False, GaldeLio.MyriadDatabaseCore6.
                                             SharedSettings.LoadProfileReportingLevelFlags.None)
            If sharedSettingsV4Temp.LoadLegacyProfile(profileName) = False Then
                MessageBox.Show(My.Resources.SetupWizardResources.MyriadPlayoutV4DataLocationSettingsCouldNotBeLoadedText,
                                GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If

            ' Only the connection string is taken from the legacy settings, and it is validated
            ' once it is in place.
            If ImportSQLSettings Then
                sharedSettingsTemp.FileLocations.SqlConnectionSettings.ConnectionString =
                sharedSettingsV4Temp.FileLocations.SqlConnectionSettings.ConnectionString
                sharedSettingsTemp.FileLocations.SqlConnectionSettings.ValidateConnectionString()
            End If

            ' Data and additional media locations move together; when they are not imported, the
            ' wizard's DataLocation is cleared so the user must choose one.
            If ImportFileLocations Then
                sharedSettingsTemp.FileLocations.Data = sharedSettingsV4Temp.FileLocations.Data
                sharedSettingsTemp.FileLocations.AdditionalMediaLocations =
                sharedSettingsV4Temp.FileLocations.AdditionalMediaLocations
            Else
                DataLocation = ""
            End If

            sharedSettingsTemp.SaveProfile()
            sharedSettingsV4Temp = Nothing
        End If

        ' Reloading without UI initialisation refreshes the wizard's bound values from the
        ' profiles just saved, without changing which setup option is selected.
        LoadSettings(False)
        ' The reload above can fill DataLocation from the saved profile, so it is cleared again
        ' when only SQL settings were imported.
        If ImportSQLSettings AndAlso Not ImportFileLocations Then DataLocation = ""

        ' The success message appears only when every selected category was loaded, merged and
        ' saved.
        MessageBox.Show(My.Resources.SetupWizardResources.YourSettingsHaveBeenImportedReviewTheseCompleteSetupWizardText,
                        GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        ExitMethod2()
        Return True
    End Function
#End Region

#Region "Normal Setup"
    ''' <summary>
    ''' Writes the playout options chosen in the wizard into the current profile; returns False
    ''' after a warning if saving fails.
    ''' </summary>
    Private Function SavePlayoutSettings() As Boolean
        Dim profileName As String = Application.ProfileName

        Dim localAppSettings As New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout)
        ' Loading first keeps every setting the wizard does not touch at its stored value.
        localAppSettings.LoadProfile(profileName, False)

        ' Set database name
        localAppSettings.Startup.AutoOpenDatabase = True
        ' The database selected in the wizard is opened automatically on startup.
        localAppSettings.Startup.InitialDatabase =
            SelectedDatabase.DBName

        'Set On Air Control Mode
        If AllowedFeatures.OnAirControl Then
            ' The inverse of the mapping in LoadSettings: not allowed gives Off, allowed only
            ' gives ByDayAndRoom, and allowed with always on gives ScheduleTypeIndependant;
            ' without the OnAirControl feature the stored mode is left as it was.
            If AllowOnAir Then
                If AlwaysOnAir Then
                    localAppSettings.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.ScheduleTypeIndependant
                Else
                    localAppSettings.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.ByDayAndRoom
                End If
            Else
                localAppSettings.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.Off
            End If
        End If
        ' The auto-login choice is stored regardless of the on-air feature.
        localAppSettings.Directory.AttemptAutoLoginOnStartup = AttemptAutoLogin

        ' Save App Settings
        If localAppSettings.SaveProfile() = False Then
            ' ExitMethod2 records the failure reason before the early return.
            MessageBox.Show(My.Resources.SetupWizardResources.MyriadPlayoutAppSettingsCouldNotBeSavedText, GetApplicationTitle(),
                            MessageBoxButton.OK, MessageBoxImage.Warning)
            ExitMethod2(, "failed to save Playout Settings")
            Return False
        End If
        localAppSettings = Nothing

        Return True
    End Function


#End Region


#Region "setup wizard completed"

    ''' <summary>
    ''' Builds a single completion event whose properties depend on the setup path taken; the
    ''' measurements dictionary is sent empty.
    ''' </summary>
    Private Sub TrackMetrics()
        Dim properties As New Dictionary(Of String, String)
        Dim measurements As New Dictionary(Of String, Double)

        ' Duration and categorisation source are reported only when a new database was created.
        If IsNewDatabase Then
            ' The duration in milliseconds is stored in the string dictionary as text.
            properties("setupDuration") = _SetupDuration.TotalMilliseconds
            properties("categorisationSource") = CategorisationSource.ToString()
        End If

        ' Quick setup adds its database type, and import adds one entry per import option; any
        ' other setup type is reported as normal setup.
        If SetupType = GaldeLio.MyriadPlayoutCore6.UI.SetupWizardSetupTypeEnum.Quick Then
            properties("setupType") = "QuickSetup"
            properties("databaseType") = QuickSetupDatabaseType.ToString()
        ElseIf SetupType = GaldeLio.MyriadPlayoutCore6.UI.SetupWizardSetupTypeEnum.Import Then
            properties("setupType") = "ImportSettings"
            properties("ImportAudioSettings") = ImportAudioSettings.ToString()
            properties("ImportApplicationSettings") = ImportApplicationSettings.ToString()
            properties("ImportSQLSettings") = ImportSQLSettings.ToString()
            properties("ImportFileLocations") = ImportFileLocations.ToString()
        Else
            properties("setupType") = "NormalSetup"
        End If

        ' The schedule source is reported only in schedule pro mode, as either the third-party
        ' value or the built-in one.
        If IsScheduleProMode Then
            If ScheduleWithThirdParty Then properties("scheduleType") = "3rdParty" Else properties("scheduleType") = "myriad"
        End If

        _WindowMetrics.TrackEvent("SetupWizardCompleted", properties, measurements)
    End Sub

#End Region
#End Region

#Region "Startup"

    ''' <summary>
    ''' Culture is applied and maximising is disabled before the settings are read, and
    ''' LoadSettings(True) then presets the radio buttons and checkboxes.
    ''' </summary>
    Private Sub SetupWizard_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        EnterMethod2()

        'Start up values

        HelperWpf.SetFrameworkElementCulture(Me)
        HelperWpf.DisableMaximizeButton(Me)
        LoadSettings(True)
        ExitMethod2()
    End Sub


    ''' <summary>
    ''' The base call comes first, so the window's native handle exists when the background hook is
    ''' attached in the dark theme.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        MyBase.OnSourceInitialized(e)
        If TelerikMethods.Current.IsDarkTheme Then GaldeLio.Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
    End Sub

#End Region

#Region "LoadSettings"


    ''' <summary>
    ''' initialiseUi controls whether the radio buttons, checkboxes and command-line overrides are
    ''' applied; passing False only refreshes the bound values from the stored profiles.
    ''' </summary>
    Private Sub LoadSettings(ByVal initialiseUi As Boolean)
        EnterMethod2()

        ' -- Metrics --
        IsMetricsEnabled = Metrics.Settings.IsEnabled
        StationExportFolder = "C:\LogFiles"
        Dim selectedLocationStr As String

        ' -- Shared Settings --
        Dim localSharedSettings As New GaldeLio.MyriadDatabaseCore6.SharedSettings()
        Append($"SharedSettings: LoadProfile '{Application.ProfileName}'")

        ' Any result other than Failed counts as an existing shared profile, whose connection
        ' string and data location are then adopted.
        If (localSharedSettings.LoadProfile(Application.ProfileName, False, GaldeLio.MyriadDatabaseCore6.
                                           SharedSettings.LoadProfileReportingLevelFlags.None)) <> SharedSettings.LoadSettingsResultEnum.Failed Then


            Append("Success")

            ' Set varibles
            SQLConnectionSettings = New GaldeLio.Common6.SqlConnectionSettings(localSharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
            DataLocation = localSharedSettings.FileLocations.Data
            Append($"DataLocation: '{DataLocation}'")

            Append($"SQLConnectionSettings: '{SQLConnectionSettings.ConnectionString}'")

            ' A server name beginning with "(localdb)" in any letter case means an existing local
            ' instance, so quick setup is preselected with that database type; any other server
            ' selects normal setup.
            If initialiseUi Then
                ' Set the UI
                If SQLConnectionSettings.ServerNameInstance.StartsWith("(localdb)", StringComparison.InvariantCultureIgnoreCase) Then
                    Append($"Detected LocalDB '{SQLConnectionSettings.ServerNameInstance}', so using QuickSetup Options ")
                    QuickSetupRadioButton.IsChecked = True
                    QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.ExistingLocalDBInstance

                Else
                    NormalSetupRadioButton.IsChecked = True
                End If

                ' With no local drive available, the manual location checkbox is ticked so the
                ' user has to supply a location.
                If SelectedLocalDrive IsNot Nothing Then
                    QuickSetupManualLocationCheckbox.IsChecked = False
                Else
                    ' no local drives
                    QuickSetupManualLocationCheckbox.IsChecked = True
                End If
            End If


        Else
            Append("SharedSettings: LoadProfile FAILED")
            ' With no shared profile, legacy settings lead to the import option; otherwise a
            ' detected data location decides between quick and normal setup.
            If initialiseUi Then
                ' ----- Legacy database settings exist -----
                If HasMyriadv4Settings = True Then
                    Append("Myriadv4 settings detected")
                    ' Set ImportExistingSettingsRadioButton
                    ImportSettingsRadioButton.IsChecked = True

                Else
                    Append("NO Myriadv4 settings detected")
                    ' ----- Legacy database settings DO NOT exist -----


                    ' Select the Quick Setup Radio Button
                    selectedLocationStr = MediaEngCoreShared.FindDataLocation(False)
                    ' When FindDataLocation returns a location it is adopted, and the local-drive
                    ' check then chooses quick or normal setup as in the branch above.
                    If selectedLocationStr > "" Then
                        Append($"Found Data Location: '{selectedLocationStr}'")

                        DataLocation = selectedLocationStr
                        If SelectedLocalDrive IsNot Nothing Then
                            QuickSetupRadioButton.IsChecked = True
                            QuickSetupManualLocationCheckbox.IsChecked = False
                        Else
                            ' no local drives
                            NormalSetupRadioButton.IsChecked = True
                            QuickSetupManualLocationCheckbox.IsChecked = True
                        End If
                    Else
                        ' With no location found, quick setup is selected and the manual location
                        ' checkbox is left as it is.
                        QuickSetupRadioButton.IsChecked = True
                    End If
                End If

                ' if there  is a setup wizard station name in the commandline then set it
                Dim stationName As String = ModGeneral.GetArgStringSection(Environment.GetCommandLineArgs(), "/SetupWizardStationName")
                ' A single station name argument fills the database name, call sign and tag line
                ' alike.
                If stationName > "" Then
                    StationDatabaseName = stationName
                    StationCallSign = stationName
                    StationTagLine = stationName
                End If

                ' if there is a setup wizard DataLocation on the command line then use it
                Dim dataLocationArg As String = ModGeneral.GetArgStringSection(Environment.GetCommandLineArgs(), "/SetupWizardDataLocation")
                ' A data location argument overrides any earlier choice and forces normal setup
                ' with a manual location.
                If dataLocationArg > "" Then
                    SetupType = GaldeLio.MyriadPlayoutCore6.UI.SetupWizardSetupTypeEnum.Normal
                    NormalSetupRadioButton.IsChecked = True
                    QuickSetupManualLocationCheckbox.IsChecked = True
                    Me.DataLocation = dataLocationArg
                End If

                ' if there is a setup wizard SQL Server on the command line then use it
                Dim sqlserver As String = ModGeneral.GetArgStringSection(Environment.GetCommandLineArgs(), "/SetupWizardSqlServer")
                ' The SQL Server argument changes only the server instance of the current
                ' connection settings.
                If sqlserver > "" Then
                    SQLConnectionSettings.ServerNameInstance = sqlserver
                End If
            End If
        End If
        ' cleanup
        localSharedSettings = Nothing


        ' -- App Settings --
        Dim appSettings As New PlayoutSettings(LocationInfo.SoftwareTypeEnum.Playout)
        Append($"AppSettings: Loading Profile '{Application.ProfileName}'")

        ' The stored on-air mode is translated back into the two wizard flags; a failed load
        ' leaves both flags and auto-login at their current values.
        If appSettings.LoadProfile(Application.ProfileName, False) Then
            Append("Success")
            ' ByDayAndRoom allows on-air only, ScheduleTypeIndependant also sets always on-air,
            ' and any other mode clears both.
            Select Case appSettings.OnAirControl.ControlMode
                Case OnAirControl.ControlModeEnum.ByDayAndRoom
                    AllowOnAir = True
                    AlwaysOnAir = False
                Case OnAirControl.ControlModeEnum.ScheduleTypeIndependant
                    AllowOnAir = True
                    AlwaysOnAir = True
                Case Else
                    AllowOnAir = False
                    AlwaysOnAir = False
            End Select
            AttemptAutoLogin = appSettings.Directory.AttemptAutoLoginOnStartup
        Else
            Append("Failed")
        End If
        ' cleanup
        appSettings = Nothing
        ExitMethod2()
    End Sub

#End Region


#Region "Metrics Policy"

    Private Sub MetricsPolicyHyperlink_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MetricsPolicyHyperlink.Click

        Try
            ' The policy link opens through the shell, and any failure to launch it is ignored so
            ' the wizard stays open.
            Process.Start(MetricsPolicyHyperlink.NavigateUri.ToString())
        Catch ex As Exception
        End Try
    End Sub

#End Region


#Region "Help / Cancel / Finish / Next / Back"


    Private Sub FinishButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles FinishButton.Click
        ' Setting DialogResult on a window shown with ShowDialog closes it, and ShowDialog returns
        ' True.
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click
        ' Closes the dialog and makes ShowDialog return False, so the caller can tell a cancel
        ' from a finish.
        Me.DialogResult = False
    End Sub


#End Region

#Region "Summary Page"

    ''' <summary>
    ''' Read-only, so bindings get the command instance held in _SummaryHyperlinkCommand, which
    ''' takes the clicked Hyperlink as its parameter.
    ''' </summary>
    Public ReadOnly Property SummaryHyperlinkCommand As DelegateCommand(Of Hyperlink)
        Get
            Return _SummaryHyperlinkCommand
        End Get
    End Property

    Private Sub OpenSummaryHyperlink(ByVal link As Hyperlink)
        ' A null link, a missing URI or a blank URL string does nothing, and a launch failure is
        ' ignored.
        If link?.NavigateUri IsNot Nothing Then
            Dim url As String = link.NavigateUri.ToString()
            If Not String.IsNullOrWhiteSpace(url) Then
                Try
                    Process.Start(url)
                Catch ex As Exception
                    ' Ignore
                End Try
            End If
        End If
    End Sub


#End Region


End Class

' Lets the setup wizard pick a Natural Music SQL Server database and react each time the user
' lands on a wizard page. BrowseForNaturalMusicDatabaseAsync shows a connection dialog and lists
' the server's databases behind a progress window. It then selects one, tests it and writes the
' result back into _NaturalMusicConnectionStr. OnEnteredPageAsync sets the navigation buttons for
' the destination page and then does that page's work: reading the licence, detecting a SQL Server
' or LocalDB instance to suggest, or running database and station setup. After setup it re-enters
' itself for the page the outcome selects. QuickSetupDatabaseType, SQLConnectionSettings,
' CurrentPage and _SetupComplete carry state between these steps.
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.Licensing6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Telerik.Windows
Imports Telerik.Windows.Controls

Partial Friend Class SetupWizard
    Inherits Window

    ''' <summary>
    ''' Returns True only when the user confirms the connection dialog, a database is chosen, and
    ''' the connection test for that database passes.
    ''' </summary>
    Private Async Function BrowseForNaturalMusicDatabaseAsync() As Task(Of Boolean)

        Dim sqlsettings As New SqlConnectionSettings(_NaturalMusicConnectionStr)

        If SqlConnectionSettingsWindow.Show(Me, sqlsettings) = False Then Return False
        ' The edited server settings are stored before any database is found. If the function
        ' later returns False because no database was found, the selection was cancelled or the
        ' test failed, they stay stored with the catalog unchanged.
        _NaturalMusicConnectionStr = sqlsettings.ConnectionString

        Dim Databases As List(Of String)
        Dim SelectedDatabase As String = ""
        Using New WaitCursor
            'Check whether the database is there and we can connect
            _Progress = New ProgressClass
            With _Progress
                .MultiLineCaption = My.Resources.DatabaseResources.ReadingDatabasesText
                .MultiLine = True
                .ShowSuccess = True

                ' This single progress item is passed into EnumerateDatabases so that it can
                ' report the connection test against it.
                Dim x As New ProgressItem(My.Resources.SetupWizardResources.TestingDatabaseConnectionText)
                _Progress.AddAction(x)
                Dim pb As ProgressBarWindow = Nothing
                pb = New ProgressBarWindow(_Progress) With {.Owner = Me}
                HelperWpf.CenterOverElement(pb, Me)
                pb.Show()
                ' The progress window is closed on both the failure path and the success path. An
                ' enumeration error is reported to the user and ends the browse with False.
                Try
                    Databases = NaturalMusicDatabase.EnumerateDatabases(sqlsettings, x)
                Catch ex As Exception
                    pb.Close()
                    ReportError(String.Format(My.Resources.DatabaseResources.ReadingNaturalMusicDatabasesOnSqlServerValueText, sqlsettings.ServerNameInstance), ex, False)
                    Return False
                End Try
                pb.Close()
            End With

            ' With no databases an information message is shown and False is returned. With
            ' exactly one database it is used without asking. With more than one the user picks
            ' from a list.
            If Databases.Count = 0 Then
                MessageBox.Show(My.Resources.DatabaseResources.NoNaturalMusicDatabasesOnThisSqlServerText,
                                GetApplicationTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                Return False
            ElseIf Databases.Count = 1 Then
                SelectedDatabase = Databases.First
            Else
                ' Each database name is both key and value. Dictionary.Add throws on a duplicate
                ' key, so the enumerated names must be distinct.
                Dim ItemList As New Dictionary(Of String, Object)
                For Each db As String In Databases
                    ItemList.Add(db, db)
                Next
                Dim SelectParams As New SelectItemWindow.SelectItemParams
                SelectParams.DialogTitle = "Select Natural Music database"
                SelectParams.DisplayKey = True
                Dim fSelectDB = New SelectItemWindow(ItemList) With {
                    .Owner = Me,
                    .Parameters = SelectParams
                }
                If fSelectDB.ShowDialog <> True Then Return False
                ' The choice is read back from the parameters object that was handed to the
                ' window. This happens only after the dialog returned True.
                SelectedDatabase = SelectParams.SelectedItem
            End If

            ' The chosen database is tested before it is committed. On failure the stored
            ' connection string keeps its previous catalog.
            If Not Await sqlsettings.TestDatabaseConnectionAsync(SelectedDatabase, 10, False) Then Return False

            ' The builder keeps every other setting from the stored string and replaces only
            ' InitialCatalog. For example, the server from the dialog plus the selected name
            ' becomes the new connection string.
            Dim sb As New SqlConnectionStringBuilder(_NaturalMusicConnectionStr) With {.InitialCatalog = SelectedDatabase}
            _NaturalMusicConnectionStr = sb.ConnectionString
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Runs when the wizard arrives at a page. It sets the Back, Next, Cancel and Finish buttons
    ''' and then does the work that page needs.
    ''' </summary>
    Private Async Function OnEnteredPageAsync(args As WizardNavigationArgs) As Task

        ' Back is hidden on the licence page and on both end pages. Its enabled state starts equal
        ' to its visibility, and the station enabler page later narrows it.
        BackIsVisible = args.DestinationPage <> SetupWizardPageEnum.LicenseAgreementPage AndAlso args.DestinationPage <> SetupWizardPageEnum.SetupCompletePage AndAlso args.DestinationPage <> SetupWizardPageEnum.SetupExitPage
        BackIsEnabled = BackIsVisible
        NextIsVisible = args.DestinationPage <> SetupWizardPageEnum.SetupCompletePage AndAlso args.DestinationPage <> SetupWizardPageEnum.SetupExitPage
        CancelIsVisible = args.DestinationPage <> SetupWizardPageEnum.SetupCompletePage AndAlso args.DestinationPage <> SetupWizardPageEnum.SetupExitPage
        ' Finish shows exactly where Next and Cancel are hidden, so the two end pages offer only
        ' Finish.
        FinishIsVisible = args.DestinationPage = SetupWizardPageEnum.SetupCompletePage OrElse args.DestinationPage = SetupWizardPageEnum.SetupExitPage

        Select Case args.DestinationPage
            Case SetupWizardPageEnum.LicenseAgreementPage
                Await ReadLicenseAsync()
            Case SetupWizardPageEnum.DatabaseOptionsPage
                ' A nonzero QuickSetupDatabaseType means detection has already run, so coming back
                ' to this page keeps the earlier choice.
                If QuickSetupDatabaseType <> 0 Then
                    'We have already read the settings
                Else
                    Dim PlayoutInstances = DatabaseMethods.GetLocalSQLDBInstances(New Version(11, 0)) 'Only read the LocalDB instances if it is SQL 2012 or higher
                    If PlayoutInstances IsNot Nothing Then
                        ' A default instance wins and stops the scan. A SQLEXPRESS instance is
                        ' recorded but the scan goes on, so a later instance of any kind replaces
                        ' it. Any other named instance is taken at once. For example,
                        ' [X\SQLEXPRESS, X\MSSQLSERVER] picks the machine name, and [X\SQLEXPRESS,
                        ' X\OTHER] picks X\OTHER.
                        For Each instance As String In PlayoutInstances
                            If instance.EndsWith("MSSQLSERVER", StringComparison.InvariantCultureIgnoreCase) Then
                                'This is a default instance - recommend using that
                                QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.MSSQL
                                ' The default instance is addressed by the machine name alone, not
                                ' by the enumerated instance string.
                                SQLConnectionSettings = New SqlConnectionSettings With {.ServerNameInstance = Environment.MachineName}
                                Exit For
                            ElseIf instance.EndsWith("SQLEXPRESS", StringComparison.InvariantCultureIgnoreCase) Then
                                QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.MSSQL
                                SQLConnectionSettings = New SqlConnectionSettings With {.ServerNameInstance = instance}
                            Else
                                QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.MSSQL
                                SQLConnectionSettings = New SqlConnectionSettings With {.ServerNameInstance = instance}
                                Exit For
                            End If
                        Next
                    End If

                    If QuickSetupDatabaseType <> 0 Then
                        'We already have read a SQL instance
                    Else
                        Dim LocalDbVersions = DatabaseMethods.GetLocalDBVersions()
                        ' The LocalDB fallback prefers MSSQLLocalDB, then v11.0. If instances
                        ' exist but neither name matches, QuickSetupDatabaseType stays zero and
                        ' SQLConnectionSettings is left untouched. If there are no versions or no
                        ' instances, LocalDB installation is chosen.
                        If LocalDbVersions IsNot Nothing AndAlso LocalDbVersions.Count > 0 Then
                            Dim LocalDbInstances = DatabaseMethods.GetLocalDBInstances()
                            If LocalDbInstances IsNot Nothing AndAlso LocalDbInstances.Count > 0 Then
                                If LocalDbInstances.Contains("MSSQLLocalDB", StringComparison.InvariantCultureIgnoreCase) Then
                                    'Connect to default LocalDB instance
                                    QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.ExistingLocalDBInstance
                                    SQLConnectionSettings = New SqlConnectionSettings With {.ServerNameInstance = "(LocalDb)\MSSQLLocalDB"}
                                ElseIf LocalDbInstances.Contains("v11.0", StringComparison.InvariantCultureIgnoreCase) Then
                                    'Connect to Playout instance
                                    QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.ExistingLocalDBInstance
                                    SQLConnectionSettings = New SqlConnectionSettings With {.ServerNameInstance = "(LocalDb)\v11.0"}
                                End If
                            Else
                                'It's not there either - we need to install LocalDB
                                QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.InstallLocalDB
                            End If
                        Else
                            'No SQL Server installed - Install SQL LocalDB
                            QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.InstallLocalDB
                        End If
                    End If
                End If
            Case SetupWizardPageEnum.StationNamePage
                StationNameTextField.Focus()
                ' Licence read errors are reported rather than thrown, so the station name page
                ' still opens with the text field focused.
                Try
                    Await ReadLicenseAsync()
                Catch ex As Exception
                    ReportError(My.Resources.SetupWizardResources.ReadingLicenseInformationErrorText, ex, False)
                End Try
            Case SetupWizardPageEnum.StationEnablerPage
                ' Back is enabled here only when an existing database is being used.
                BackIsEnabled = IsNewDatabase = False
                ' Station enabler details are read only on forward navigation, so returning to
                ' this page with Back does not read them again.
                If args.IsForward Then
                    Await ReadStationEnablerAsync()
                End If
            Case SetupWizardPageEnum.DatabaseSetupPage
                UpdateLayout()
                ' The setup page is kept so that UpdatePageStatuses can record the move from it to
                ' whichever page the setup outcome selects.
                Dim oldPage = CurrentPage
                Using New WaitCursor
                    IsBusy = True
                    ' Success with a new database goes to the station enabler page. Success with
                    ' an existing database goes to the finished page. Failure goes to the setup
                    ' failed page.
                    If Await RunDatabaseAndStationSetup() Then
                        If IsNewDatabase Then
                            CurrentPage = Pages.Where(Function(p) p.PageType = SetupWizardPageEnum.StationEnablerPage).FirstOrDefault
                        Else
                            CurrentPage = Pages.Where(Function(p) p.PageType = SetupWizardPageEnum.FinishedPage).FirstOrDefault
                        End If
                    Else
                        CurrentPage = Pages.Where(Function(p) p.PageType = SetupWizardPageEnum.SetupFailedPage).FirstOrDefault
                    End If
                    IsBusy = False
                End Using

                UpdatePageStatuses(oldPage, CurrentPage, args.IsForward)
                ' Re-entering as a forward move applies the chosen page's buttons and work. That
                ' page is never the database setup page, so the recursion goes only one level
                ' deep.
                Await OnEnteredPageAsync(New WizardNavigationArgs With {.IsForward = True, .DestinationPage = CurrentPage.PageType})
            Case SetupWizardPageEnum.SetupCompletePage
                ' Both the complete page and the exit page mark setup as complete.
                _SetupComplete = True
            Case SetupWizardPageEnum.SetupExitPage
                _SetupComplete = True
        End Select

    End Function
End Class

' Licensing and database steps of the setup wizard window. OpenMyriadDatabaseAsync sets the shared
' _MyriadDatabase field from the current profile, selected database and connection settings, and
' InstallStationEnablerCodeAsync relies on that field, so the database must be opened first. The
' licence button creates a single LicenseManager on demand and re-reads the licence once its
' window closes. The evaluation button reads the licence, shows the evaluation terms and then
' moves the wizard to the Database page.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Licensing6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6
Imports GaldeLio.Publishing6.Models
Imports GaldeLio.Publishing6.UI

Partial Friend Class SetupWizard
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Methods"

    ''' <summary>
    ''' Installs a station enabler code from the /SetupWizardStationEnablerCode=##### command line argument
    ''' </summary>
    Private Async Function InstallStationEnablerCodeAsync() As Task
        Dim Value As String = GetArgStringSection(Environment.GetCommandLineArgs, "/SetupWizardStationEnablerCode")
        ' A code from the command line is installed silently; if there is none or installing it
        ' returns Nothing, the interactive licensing dialog is shown instead.
        If Value > "" AndAlso Await DbCoreUIShared.InstallStationEnablerLicensingAsync(_MyriadDatabase, 0, Value, False) IsNot Nothing Then
            Await ReadStationEnablerAsync()
        Else
            Await DbCoreUIShared.ShowStationEnablerLicensingAsync(Me, _MyriadDatabase, 0)
            ' Both branches re-read the enabler so the wizard reflects whatever was installed.
            Await ReadStationEnablerAsync()
        End If
    End Function

    Private Async Function OpenMyriadDatabaseAsync() As Task(Of Boolean)
        Dim ProfileName = Application.ProfileName
        Dim SharedSettings = New SharedSettings

        ' The profile has to be loaded before FileLocations is read on the next line.
        SharedSettings.LoadProfile(ProfileName)
        _MyriadDatabase = New MyriadDatabase(Nothing, SharedSettings.FileLocations, Nothing)
        Dim Param = New OpenDatabaseParams With {.BypassScheduleDefaultCreation = True}
        ' The returned Boolean reports whether the open succeeded.
        Return Await _MyriadDatabase.OpenDatabaseAsync(SelectedDatabase.DBName, SQLConnectionSettings.ConnectionString, Param)

    End Function

#End Region

#Region "Event handlers"

    Private Async Sub InstallLicenseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles InstallLicenseButton.Click
        Dim AppName As String = If(IsCurrentAppMyriadSchedule, "MyriadSchedule6", "MyriadPlayout5")

        ' The manager is kept and reused, so repeated clicks do not create new instances.
        If LicenseManager Is Nothing Then
            LicenseManager = New GaldeLio.Licensing6.LicenseManager(_LicenseParams, AppName, True, True)
        End If

        LicenseManager.ShowLicensingWindow(Me)
        Await ReadLicenseAsync()

    End Sub

    Private Async Sub UseEvalLicenseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles UseEvalLicenseButton.Click
        Await ReadLicenseAsync()

        Dim Manager = LicenseManager
        MessageBox.Show($"{Manager.EvaluationDaysDescription}{vbLf}{vbLf}{Manager.EvaluationNotes}",
                        My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Dim Args = New WizardNavigationArgs With {
            .IsForward = True,
            .DestinationPage = SetupWizardPageEnum.Database
        }

        ' The previous page is kept so UpdatePageStatuses can update both the page being left and
        ' the Database page.
        Dim PreviousPage = CurrentPage
        CurrentPage = Pages.Where(Function(p) p.PageType = SetupWizardPageEnum.Database).FirstOrDefault()
        UpdatePageStatuses(PreviousPage, CurrentPage, True)
        Await OnEnteredPageAsync(Args)

    End Sub

#End Region

End Class

Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI

' The wizard's page engine and the commands its pages bind.
Partial Class SetupWizard

    ''' <summary>One page for each page of the wizard, in the order the page list shows them.</summary>
    Private Sub CreatePages()
        Pages = [Enum].GetValues(GetType(SetupWizardPageEnum)).Cast(Of SetupWizardPageEnum).Distinct().
            Select(Function(p) New SetupWizardPage(p)).ToList()
    End Sub

    ''' <summary>The page left is done when moving on and not visited when moving back; the new page is current.</summary>
    Private Sub UpdatePageStatuses(oldPage As SetupWizardPage, newPage As SetupWizardPage, isForward As Boolean)
        If oldPage IsNot Nothing Then oldPage.Status = If(isForward, SetupWizardPageStatusEnum.Visited, SetupWizardPageStatusEnum.NotVisited)
        If newPage IsNot Nothing Then newPage.Status = SetupWizardPageStatusEnum.Current
    End Sub

    Private Sub SelectSqlServerConnection()
        Dim settings As New SqlConnectionSettings(SQLConnectionSettings.ConnectionString)
        If SqlConnectionSettingsWindow.Show(Me, settings) Then SQLConnectionSettings = settings
    End Sub

    Private Function CanSelectSqlServerConnection() As Boolean
        Return Not IsBusy
    End Function

    Private Function CanTestSqlServerConnection() As Boolean
        Return Not IsBusy AndAlso Not String.IsNullOrWhiteSpace(SQLConnectionSettings?.ServerNameInstance)
    End Function

    Private Sub SelectDataLocation()
        Dim dialog As New Microsoft.Win32.SaveFileDialog With {.Title = My.Resources.SetupWizardResources.YouMustChooseTheFileLocationForYourMyriadDataFilesText,
                                                               .FileName = "Data", .CheckPathExists = False, .OverwritePrompt = False}
        If Not String.IsNullOrWhiteSpace(DataLocation) AndAlso Directory.Exists(DataLocation) Then dialog.InitialDirectory = DataLocation
        If dialog.ShowDialog(Me) = True Then DataLocation = Path.GetDirectoryName(dialog.FileName)
    End Sub

    Private Function CanSelectDataLocation() As Boolean
        Return Not IsBusy
    End Function

    ''' <summary>True when the chosen SQL server answers; a failure is reported unless silent.</summary>
    Private Function TestSqlDBConnection(silentMode As Boolean) As Boolean
        Return SQLConnectionSettings.TestServerConnection(10, silentMode)
    End Function

    ''' <summary>The SQL server instances on this computer that answer a connection.</summary>
    Public Property SqlServerInstances As List(Of String)

    Private Sub RefineSqlServerInstancesWithTest()
        Dim instances = If(DatabaseMethods.GetLocalSQLDBInstances(New Version(11, 0)), New List(Of String))
        SqlServerInstances = SqlConnectionSettings.RefineServerInstancesWithTest(instances, 2)
        NotifyPropertyChanged("SqlServerInstances")
    End Sub

    ''' <summary>Saves the station logo at StationLogoUri to the file given.</summary>
    Private Sub DownloadBDotRLogo(filename As String)
        Using client As New Net.WebClient
            client.DownloadFile(New Uri(StationLogoUri), filename)
        End Using
    End Sub
End Class

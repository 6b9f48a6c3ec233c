' Adds to the setup wizard window a holder for page-navigation details and a routine that tests
' the SQL Server connection settings, reporting success in a message box.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Telerik.Windows.Controls

Partial Friend Class SetupWizard
    Inherits Window

#Region "Private Types"


    ''' <summary>
    ''' Groups the destination page, the direction of the move and a cancel flag for one wizard
    ''' navigation.
    ''' </summary>
    Private Class WizardNavigationArgs

        Public Property DestinationPage As SetupWizardPageEnum

        Public Property Cancel As Boolean

        Public Property IsForward As Boolean
    End Class


#End Region

    Private Sub TestSqlServerConnection()
        ' Only a passing test gives feedback here; when TestServerConnection returns False, this
        ' method shows nothing.
        If SQLConnectionSettings.TestServerConnection(10, False) Then
            MessageBox.Show(Global.GaldeLio.MyriadPlayout6.My.Resources.SetupWizardResources.ConnectionToSQLServerTestedSuccessfullyText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub


End Class

Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6.Notifications
    ''' <summary>Tells the operator that something needs them (e.g. the System.Alert command).</summary>
    Public NotInheritable Class UserActionNeededHandler
        Private Sub New()
        End Sub

        Public Shared Sub ShowInAlert(message As String)
            MessageBox.Show(message, Application.Current?.MainWindow?.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
        End Sub
    End Class
End Namespace

Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public NotInheritable Class DbCoreShared
        ''' <summary>Explains to the user how notification recipients are written.</summary>
        Public Shared Sub NotificationSubscriberHelp(owner As Window)
            ' Doubled quotes inside the literal show as plain quotes, so the user sees
            ' "pushover:<key>" and ";".
            Dim text = "Each recipient is an e-mail address (name@example.com), or a Pushover user key written as ""pushover:<key>"". Separate recipients with "";""."
            ' With an owner, the box is modal to that window; with none, it is shown unowned.
            If owner Is Nothing Then
                MessageBox.Show(text, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show(owner, text, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Sub
    End Class
End Namespace

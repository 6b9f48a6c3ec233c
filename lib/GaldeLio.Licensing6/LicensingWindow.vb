Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Licensing6
    ''' <summary>
    ''' The licence key entry: the key is sent to the licence server and the window closes once it
    ''' is granted.
    ''' </summary>
    Friend Class LicensingWindow
        Inherits Window

        Private ReadOnly _LicenseManager As LicenseManager
        ''' <summary>
        ''' The key the user types or pastes; its text is read only when Install is pressed.
        ''' </summary>
        Private ReadOnly _KeyTextBox As New TextBox With {.MinWidth = 320, .Margin = New Thickness(0, 4, 0, 8)}

        Public Sub New(licenseManager As LicenseManager)
            _LicenseManager = licenseManager
            Title = "Licence"
            SizeToContent = SizeToContent.WidthAndHeight
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ' IsDefault lets Enter in the key box press Install.
            Dim installButton As New Button With {.Content = "Install", .IsDefault = True, .MinWidth = 80, .HorizontalAlignment = HorizontalAlignment.Right}
            AddHandler installButton.Click, AddressOf InstallButton_Click
            Dim panel As New StackPanel With {.Margin = New Thickness(12)}
            panel.Children.Add(New TextBlock With {.Text = "Licence key"})
            panel.Children.Add(_KeyTextBox)
            panel.Children.Add(installButton)
            Content = panel
        End Sub

        Private Async Sub InstallButton_Click(sender As Object, e As RoutedEventArgs)
            ' The window waits for the licence manager's answer without blocking, and sends the
            ' key with surrounding spaces trimmed.
            If Await _LicenseManager.InstallLicenseKeyAsync(_KeyTextBox.Text.Trim) Then
                ' Setting DialogResult closes the window and makes ShowDialog return True, so the
                ' window must be opened with ShowDialog.
                DialogResult = True
            Else
                ' On refusal the window stays open with the key still in the box, so the user can
                ' correct it and try again.
                MessageBox.Show(Me, "The licence server did not accept this licence key.", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        End Sub
    End Class
End Namespace

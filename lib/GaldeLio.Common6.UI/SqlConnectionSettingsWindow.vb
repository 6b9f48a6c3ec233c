Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Common6.UI
    ''' <summary>Edits how a SQL server is reached: server\instance, and Windows or user/password login.</summary>
    Public Class SqlConnectionSettingsWindow
        Inherits Window

        ''' <summary>
        ''' Holds the server as server\instance.
        ''' </summary>
        Private ReadOnly _Server As New TextBox
        ''' <summary>
        ''' Checked means user and password login; unchecked means Windows login.
        ''' </summary>
        Private ReadOnly _UserPassword As New CheckBox With {.Content = "Log in with a user name and password", .Margin = New Thickness(0, 6, 0, 6)}
        Private ReadOnly _Login As New TextBox
        Private ReadOnly _Password As New PasswordBox

        ''' <summary>
        ''' Copies the settings into the fields; nothing is written back until Show sees a
        ''' confirmation.
        ''' </summary>
        Private Sub New(settings As SqlConnectionSettings)
            Title = "SQL Server Connection"
            Width = 380
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            _Server.Text = settings.ServerNameInstance
            ' Only the UserPassword mode checks the box, so any other mode shows as Windows and is
            ' saved as Windows on OK.
            _UserPassword.IsChecked = settings.AuthenticationMode = SqlConnectionSettings.AuthenticationModeEnum.UserPassword
            ' The login and password fields stay editable whatever the box says, and their values
            ' are saved either way.
            _Login.Text = settings.LoginName
            _Password.Password = settings.Password
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(New TextBlock With {.Text = "Server\Instance"})
            panel.Children.Add(_Server)
            panel.Children.Add(_UserPassword)
            panel.Children.Add(New TextBlock With {.Text = "User name"})
            panel.Children.Add(_Login)
            panel.Children.Add(New TextBlock With {.Text = "Password"})
            panel.Children.Add(_Password)
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 6, 0)}
            ' OK confirms without checking the fields.
            AddHandler ok.Click, Sub() DialogResult = True
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            buttons.Children.Add(ok)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75})
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        ''' <summary>True when the user confirmed; the settings then hold what was entered.</summary>
        Public Overloads Shared Function Show(owner As Window, settings As SqlConnectionSettings) As Boolean
            Dim window As New SqlConnectionSettingsWindow(settings)
            If owner IsNot Nothing AndAlso owner.IsVisible Then window.Owner = owner
            ' On cancel the settings are left exactly as passed in.
            If window.ShowDialog() <> True Then Return False
            settings.ServerNameInstance = window._Server.Text.Trim
            ' IsChecked is a nullable Boolean; only True selects UserPassword.
            settings.AuthenticationMode = If(window._UserPassword.IsChecked = True, SqlConnectionSettings.AuthenticationModeEnum.UserPassword, SqlConnectionSettings.AuthenticationModeEnum.Windows)
            settings.LoginName = window._Login.Text.Trim
            ' The password is kept as typed, without trimming, so leading or trailing spaces stay.
            settings.Password = window._Password.Password
            ' Runs after all four fields are set, so it works on the new values.
            settings.ValidateConnectionString()
            Return True
        End Function
    End Class
End Namespace

Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadMediaEngineCore6.UI
    ''' <summary>
    ''' Edits a profile's media engine settings (the number of players, within the caller's range);
    ''' OK saves them and closes with True.
    ''' </summary>
    Public Class MediaEngineSettingsWindow
        Inherits Window

        <Flags>
        Public Enum DisplaySettingsFlags
            Normal = 0
            NoLoginLogoutControls = 1
        End Enum

        Public Class SettingsWindowParams
            Public Property Flags As DisplaySettingsFlags = DisplaySettingsFlags.Normal
            Public Property MinimumNumberPlayers As Integer = 1
            Public Property MaximumNumberPlayers As Integer = 12
            Public Property ShowSSDebugSettings As Boolean = True
            ''' <summary>A remote engine's players and their order, shown as the host has them.</summary>
            Public Property RemotePlayers As Dictionary(Of Integer, PlayerSettings)
            Public Property RemotePlayerOrders As List(Of Integer)
        End Class

        Private ReadOnly _Settings As New MediaEngineSettings
        Private ReadOnly _Params As SettingsWindowParams
        Private ReadOnly _NumberPlayersComboBox As New ComboBox With {.Margin = New Thickness(8)}

        ''' <summary>
        ''' filenameSuffix picks a station's own settings file (MediaEngineSettings{suffix}.json in
        ''' the profile's folder); "" the profile's.
        ''' </summary>
        Public Sub New(appType As MediaEngineSettings.LoadProfileAppTypeEnum, params As SettingsWindowParams, profileName As String, filenameSuffix As String)
            _Params = If(params, New SettingsWindowParams)
            _Settings.LoadProfile(appType, profileName, filenameSuffix, False)

            Title = "Media Engine Settings"
            SizeToContent = SizeToContent.WidthAndHeight
            For count As Integer = _Params.MinimumNumberPlayers To _Params.MaximumNumberPlayers
                _NumberPlayersComboBox.Items.Add(count)
            Next
            _NumberPlayersComboBox.SelectedItem = Math.Max(_Params.MinimumNumberPlayers, Math.Min(_Params.MaximumNumberPlayers, _Settings.NumberPlayers))

            Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(8), .MinWidth = 75}
            AddHandler okButton.Click, AddressOf OkButton_Click
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(okButton)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Margin = New Thickness(8), .MinWidth = 75})
            Dim panel As New StackPanel
            panel.Children.Add(New TextBlock With {.Text = "Number of players", .Margin = New Thickness(8, 8, 8, 0)})
            panel.Children.Add(_NumberPlayersComboBox)
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
            _Settings.NumberPlayers = CInt(_NumberPlayersComboBox.SelectedItem)
            If _Settings.SaveProfile() Then DialogResult = True
        End Sub
    End Class
End Namespace

Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Linq
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6.UI
    ''' <summary>
    ''' Edits a profile's media engine settings (the number of players, within the caller's range) and
    ''' its players (their settings and order), or the remote engine's players the caller hands it;
    ''' OK gives the players back, saves the settings and closes with True.
    ''' </summary>
    Public Class MediaEngineSettingsWindow
        Inherits Window

        ''' <summary>
        ''' Bit flags combined with Or; Normal (0) sets none of them.
        ''' </summary>
        <Flags>
        Public Enum DisplaySettingsFlags
            Normal = 0
            NoLoginLogoutControls = 1
        End Enum

        ''' <summary>
        ''' Options the caller passes to the constructor; Minimum and MaximumNumberPlayers bound the
        ''' choices in the number-of-players combo box, both ends included.
        ''' </summary>
        Public Class SettingsWindowParams
            Public Property Flags As DisplaySettingsFlags = DisplaySettingsFlags.Normal
            Public Property MinimumNumberPlayers As Integer = 1
            Public Property MaximumNumberPlayers As Integer = 12
            Public Property ShowSSDebugSettings As Boolean = True
            ''' <summary>A remote engine's players and their order, shown as the host has them.</summary>
            Public Property RemotePlayers As Dictionary(Of Integer, PlayerSettings)
            ''' <summary>
            ''' Falls back on the profile's order separately from RemotePlayers, so remote players
            ''' given without an order are listed in the profile's order, keeping only the
            ''' references they have, then the rest.
            ''' </summary>
            Public Property RemotePlayerOrders As List(Of Integer)
        End Class

        ''' <summary>A player as the window shows it: its reference and a copy of its settings, given back on OK.</summary>
        Public Class PlayerItem
            Public Property Reference As Integer
            Public Property Settings As PlayerSettings
        End Class

        Private ReadOnly _Settings As New MediaEngineSettings
        ''' <summary>
        ''' Holds the caller's RemotePlayers dictionary itself, or the loaded profile's Players; OK
        ''' writes into that object, so the caller sees the edits in its own dictionary.
        ''' </summary>
        Private ReadOnly _Players As Dictionary(Of Integer, PlayerSettings)
        ''' <summary>
        ''' Like _Players, the list object is shared; OK clears and refills it rather than replacing
        ''' it.
        ''' </summary>
        Private ReadOnly _PlayerOrders As List(Of Integer)
        ''' <summary>
        ''' The grid's rows; their order after any moves becomes the saved player order.
        ''' </summary>
        Private ReadOnly _PlayerItems As New ObservableCollection(Of PlayerItem)
        ''' <summary>
        ''' No added rows and no generated columns: the rows are only the players built in the
        ''' constructor, and the columns are the ones it adds.
        ''' </summary>
        Private ReadOnly _PlayersGrid As New DataGrid With {.ItemsSource = _PlayerItems, .AutoGenerateColumns = False, .CanUserAddRows = False, .Margin = New Thickness(8)}
        Private ReadOnly _Params As SettingsWindowParams
        Private ReadOnly _NumberPlayersComboBox As New ComboBox With {.Margin = New Thickness(8)}

        ''' <summary>
        ''' filenameSuffix picks a station's own settings file (MediaEngineSettings{suffix}.json in
        ''' the profile's folder); "" the profile's.
        ''' </summary>
        Public Sub New(appType As MediaEngineSettings.LoadProfileAppTypeEnum, params As SettingsWindowParams, profileName As String, filenameSuffix As String)
            ' A Nothing params falls back on a fresh SettingsWindowParams, so the range is 1 to
            ' 12, the remote lists are Nothing and the profile's own players are edited.
            _Params = If(params, New SettingsWindowParams)
            ' The profile is loaded before anything else reads _Settings; the combo box, the
            ' player loop and the fallbacks below all depend on its NumberPlayers, Players and
            ' PlayerOrders.
            _Settings.LoadProfile(appType, profileName, filenameSuffix, False)

            Title = "Media Engine Settings"
            SizeToContent = SizeToContent.WidthAndHeight
            ' One item per count, both ends included: the default range 1 to 12 gives 12 items,
            ' and a minimum above the maximum gives none.
            For count As Integer = _Params.MinimumNumberPlayers To _Params.MaximumNumberPlayers
                _NumberPlayersComboBox.Items.Add(count)
            Next
            ' Clamps the profile's count into the range: 16 players with range 1 to 12 selects 12,
            ' and 0 selects 1.
            _NumberPlayersComboBox.SelectedItem = Math.Max(_Params.MinimumNumberPlayers, Math.Min(_Params.MaximumNumberPlayers, _Settings.NumberPlayers))
            ' A local profile's players are those its engine makes, each with its own settings.
            If _Params.RemotePlayers Is Nothing Then
                For reference = 1 To _Settings.NumberPlayers
                    _Settings.GetPlayerSettings(reference)
                Next
            End If
            _Players = If(_Params.RemotePlayers, _Settings.Players)
            _PlayerOrders = If(_Params.RemotePlayerOrders, _Settings.PlayerOrders)
            ' Known orders come first, then keys the order list lacks, and references without
            ' settings are dropped: orders [2, 1, 5] with keys {1, 2, 3} gives rows 2, 1, 3.
            For Each reference In _PlayerOrders.Concat(_Players.Keys.Except(_PlayerOrders)).Where(AddressOf _Players.ContainsKey)
                ' The JSON round trip gives each row its own copy of the settings, so grid edits
                ' reach _Players only on OK; Cancel discards them.
                _PlayerItems.Add(New PlayerItem With {.Reference = reference, .Settings = JsonConvert.DeserializeObject(Of PlayerSettings)(JsonConvert.SerializeObject(_Players(reference)))})
            Next
            ' Read-only because the reference is the key the settings go back under on OK.
            _PlayersGrid.Columns.Add(New DataGridTextColumn With {.Header = "Player", .Binding = New Data.Binding(NameOf(PlayerItem.Reference)), .IsReadOnly = True})
            For Each column In {NameOf(PlayerSettings.Name), NameOf(PlayerSettings.AudioUid), NameOf(PlayerSettings.DeviceId)}
                ' Each binding path runs through the row's copy, for example "Settings.Name", so
                ' edits write into that copy.
                _PlayersGrid.Columns.Add(New DataGridTextColumn With {.Header = column, .Binding = New Data.Binding($"{NameOf(PlayerItem.Settings)}.{column}")})
            Next
            _PlayersGrid.Columns.Add(New DataGridCheckBoxColumn With {.Header = NameOf(PlayerSettings.AlwaysSendToOcp), .Binding = New Data.Binding($"{NameOf(PlayerItem.Settings)}.{NameOf(PlayerSettings.AlwaysSendToOcp)}")})
            Dim moveUpButton As New Button With {.Content = "Move up", .Margin = New Thickness(8), .MinWidth = 75}
            ' SelectedIndex is -1 with no selection and 0 at the top; both are ignored. Index 2
            ' moves to 1.
            AddHandler moveUpButton.Click, Sub() If _PlayersGrid.SelectedIndex > 0 Then _PlayerItems.Move(_PlayersGrid.SelectedIndex, _PlayersGrid.SelectedIndex - 1)

            ' IsDefault lets Enter press OK.
            Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(8), .MinWidth = 75}
            AddHandler okButton.Click, AddressOf OkButton_Click
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(moveUpButton)
            buttons.Children.Add(okButton)
            ' IsCancel closes the dialog without running OkButton_Click, so nothing is written
            ' back or saved.
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Margin = New Thickness(8), .MinWidth = 75})
            Dim panel As New StackPanel
            panel.Children.Add(New TextBlock With {.Text = "Number of players", .Margin = New Thickness(8, 8, 8, 0)})
            panel.Children.Add(_NumberPlayersComboBox)
            panel.Children.Add(_PlayersGrid)
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
            ' Commits a cell still being edited; without it the last typed value would not yet be
            ' in item.Settings when it is copied below.
            _PlayersGrid.CommitEdit(DataGridEditingUnit.Row, True)
            For Each item In _PlayerItems
                ' Each copy replaces the entry under its reference.
                _Players(item.Reference) = item.Settings
            Next
            _PlayerOrders.Clear()
            ' The new order is the grid's row order.
            _PlayerOrders.AddRange(_PlayerItems.Select(Function(i) i.Reference))
            _Settings.NumberPlayers = CInt(_NumberPlayersComboBox.SelectedItem)
            ' Only a successful save sets DialogResult, which closes the window; a failed save
            ' leaves it open, with the players and order already written into the shared objects.
            If _Settings.SaveProfile() Then DialogResult = True
        End Sub
    End Class
End Namespace

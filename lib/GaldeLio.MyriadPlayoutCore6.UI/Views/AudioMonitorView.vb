Imports GaldeLio.AudioMonitorCore6
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The audio monitor tile: its settings are kept in the layout and shown for editing on request.</summary>
    Public Class AudioMonitorView
        Inherits ViewTileBase

        <ViewTileLayoutSetting>
        Public Property AudioMonitorSettings As New AudioMonitorSettings

        Public ReadOnly Property DisplaySettingsCommand As New DelegateCommand(AddressOf DisplaySettings)

        Private Sub DisplaySettings()
            Dim settingsWindow As New Window With {.Title = TileTitle, .Content = New ContentControl With {.Content = AudioMonitorSettings}, .Owner = Window.GetWindow(Me), .SizeToContent = SizeToContent.WidthAndHeight}
            settingsWindow.ShowDialog()
        End Sub
    End Class
End Namespace

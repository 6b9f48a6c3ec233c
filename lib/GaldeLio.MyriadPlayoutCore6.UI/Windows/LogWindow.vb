Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A station's log, with the engine's players beside it, in a window placed where the user's preferences last had it.</summary>
    Public Class LogWindow
        Inherits Window

        Public ReadOnly Property LogView As New LogView
        Public ReadOnly Property MediaPlayersView As New MediaPlayersView
        Public ReadOnly Property Preferences As LogWindowPreferences

        Sub New(database As MyriadDatabase, stationId As Integer, lockToStation As Boolean, singleStationEnabled As Boolean, preferences As LogWindowPreferences)
            Me.Preferences = preferences
            ' Only a locked window pins the log to the station; otherwise the station given here
            ' is not applied.
            If lockToStation Then LogView.LockToStationId = stationId
            Title = LogView.TileTitle
            Dim panel As New DockPanel
            ' The players are added first and docked at the bottom, so the log, as the last child,
            ' fills the rest of the window.
            DockPanel.SetDock(MediaPlayersView, Dock.Bottom)
            panel.Children.Add(MediaPlayersView)
            panel.Children.Add(LogView)
            Content = panel
            ' A saved width of zero or less means no placement was ever recorded, so the window
            ' keeps its default size and position.
            If preferences IsNot Nothing AndAlso preferences.LastPosition.Width > 0 Then
                Left = preferences.LastPosition.Left
                Top = preferences.LastPosition.Top
                Width = preferences.LastPosition.Width
                Height = preferences.LastPosition.Height
            End If
        End Sub

        Protected Overrides Sub OnClosed(e As EventArgs)
            ' The placement is stored on close, so the next window built with these preferences
            ' opens in the same place.
            If Preferences IsNot Nothing Then Preferences.LastPosition = New Rect(Left, Top, Width, Height)
            MyBase.OnClosed(e)
        End Sub
    End Class
End Namespace

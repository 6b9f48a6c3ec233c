Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A player's status as the playout program's commands report it (sent as JSON).</summary>
    Public Class PlayerStatusResult
        Public Property PlayerIndex As Integer
        Public Property StationId As Integer
        Public Property Status As MediaPlayerState.StatusEnum
        Public Property MediaId As Integer?
        Public Property ItemTitle As String = ""

        Public Sub New()
        End Sub

        ''' <summary>The player's status now; station 0, the title empty when no item is loaded.</summary>
        Public Sub New(player As MediaPlayerBase)
            PlayerIndex = player.Reference
            Status = player.State.Status
            MediaId = player.MediaId
            ItemTitle = If(player.State.MediaItem Is Nothing, "", player.State.MediaItem.ItemTitle)
        End Sub
    End Class
End Namespace

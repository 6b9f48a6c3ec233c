Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>What the playout program asks of its engine as a whole: ducking, its play logs, its metrics.</summary>
    Partial Public Class MediaEngine
        Private _MetricsWatcher As Metrics.ObjectWatcher

        ''' <summary>Ducks every player to duckedPercent of its volume, or lifts the ducking.</summary>
        Public Sub SetPlayersDucked(ducked As Boolean, duckedPercent As Double)
            For Each player In MediaPlayers.Players.Values
                player.DuckedVolumeScaleFactor = CSng(duckedPercent / 100)
                player.PlayerIsDucked = ducked
            Next
        End Sub

        ''' <summary>Adds an item played outside the players (entered by hand) to the play logs.</summary>
        Public Sub AddLocalPlayLog(item As PlayLogItem)
            AddPlayLog(item)
        End Sub

        ''' <summary>Sends the engine's make-up (where its players are, how many players and recorders) with the program's shared properties.</summary>
        Public Sub SendMetricsStatistics(sharedProps As Dictionary(Of String, String))
            Dim props As New Dictionary(Of String, String)(sharedProps) From {
                {"playersType", PlayersType.ToString},
                {"numberPlayers", MediaPlayers.NumberPlayers.ToString(Globalization.CultureInfo.InvariantCulture)},
                {"numberRecorders", MediaRecorders.NumberDevices.ToString(Globalization.CultureInfo.InvariantCulture)}}
            GetMetricsWatcher.TrackEvent("MediaEngine.Statistics", props)
        End Sub

        ''' <summary>Sends the engine's metrics: the play logs waiting, and with includePlayers each player's status.</summary>
        Public Sub SendMetrics(includePlayers As Boolean, sharedProps As Dictionary(Of String, String))
            Dim props As New Dictionary(Of String, String)(sharedProps)
            SyncLock _PlayLogs
                props("pendingPlayLogs") = _PlayLogs.Count.ToString(Globalization.CultureInfo.InvariantCulture)
            End SyncLock
            If includePlayers Then
                For Each player In MediaPlayers.Players.Values
                    props($"player{player.Reference}") = player.State.Status.ToString
                Next
            End If
            GetMetricsWatcher.TrackEvent("MediaEngine.Metrics", props)
        End Sub

        Private Function GetMetricsWatcher() As Metrics.ObjectWatcher
            If _MetricsWatcher Is Nothing Then _MetricsWatcher = New Metrics.ObjectWatcher(Me, False, False)
            Return _MetricsWatcher
        End Function
    End Class
End Namespace

Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class ActiveStationInfo
    ''' <summary>
    ''' Starts the station's log playing in Auto where DoAutoRestartAsync would: after the log item
    ''' still playing in a player, which leads the log, or else at the first item due from now (the
    ''' next hour when none is), pressing Go; it takes on-air control when the studio had it. False
    ''' without an engine or log, or when the mode can't change.
    ''' </summary>
    Public Async Function LogStartAsync(wasOnAir As Boolean) As Task(Of Boolean)
        If Qae?.MediaEngine Is Nothing OrElse MyriadLog Is Nothing Then Return False
        Dim params As New IQae.ChangeModeParams With {.NewMode = DbCoreShared.QaeModeEnum.Auto,
                                                      .Reason = IQae.ChangeModeReasonEnum.AutoPresenter,
                                                      .ForceTakeOnAirControl = wasOnAir,
                                                      .SilentMode = True}
        Dim playing = Qae.MediaEngine.MediaPlayers.Players.FirstOrDefault(Function(p) p.Value.State.IsPlaying AndAlso p.Value.LogReference <> 0)
        Dim playingSequence = If(playing.Value Is Nothing, New LogItemSequence, MyriadLog.ReadItemSequence(playing.Value.LogReference))
        If playingSequence.SequenceBase > 0 Then
            params.StartSequence = playingSequence
            params.StartAfterItemInPlayer = playing.Key
        Else
            params.StartSequence = MyriadLog.ReadFirstItemSequenceAfterTime(Date.UtcNow)
            If params.StartSequence.Reference = 0 Then params.StartSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow.AddHours(1)), 0)
        End If
        If Not Await Qae.ChangeModeAsync(params) Then Return False
        Return params.StartAfterItemInPlayer > 0 OrElse Await Qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.AutoDefault)
    End Function
End Class

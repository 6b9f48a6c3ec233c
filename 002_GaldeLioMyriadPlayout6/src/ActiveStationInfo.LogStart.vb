Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class ActiveStationInfo
    ''' <summary>
    ''' Starts the station's log playing in Auto from the start of the current hour, taking on-air
    ''' control when the studio had it, and presses Go. False without an engine or when the mode
    ''' can't change.
    ''' </summary>
    Public Async Function LogStartAsync(wasOnAir As Boolean) As Task(Of Boolean)
        If Qae Is Nothing Then Return False
        Dim params As New IQae.ChangeModeParams With {.NewMode = DbCoreShared.QaeModeEnum.Auto,
                                                      .StartSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow), 0),
                                                      .Reason = IQae.ChangeModeReasonEnum.AutoPresenter,
                                                      .ForceTakeOnAirControl = wasOnAir,
                                                      .SilentMode = True}
        If Not Await Qae.ChangeModeAsync(params) Then Return False
        Return Await Qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.AutoDefault)
    End Function
End Class

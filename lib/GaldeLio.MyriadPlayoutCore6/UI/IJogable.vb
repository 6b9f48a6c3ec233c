Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A view a jog wheel or shuttle ring moves through (an editor's position).</summary>
    Public Interface IJogable
        Enum JogDirection
            Forward
            Backward
            Increasing = Forward
            Decreasing = Backward
            Back = Backward
        End Enum

        Sub DoJog(jog As JogDirection)
        Sub DoShuttleStart(shuttleAmount As Integer)
        Sub DoShuttleChanged(shuttleAmount As Integer)
        Sub DoShuttleFinish()
        Sub DoPlayPause()
        Sub DoPlayHook()
        Sub DoStop()
    End Interface
End Namespace

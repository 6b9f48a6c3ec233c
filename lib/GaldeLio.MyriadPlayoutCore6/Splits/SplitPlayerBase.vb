Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>A player of one station's split breaks and groups, in this program or at a remote client.</summary>
    Public MustInherit Class SplitPlayerBase
        Public ReadOnly Property StationId As Integer

        Sub New(stationId As Integer)
            Me.StationId = stationId
        End Sub

        ''' <summary>Plays, cues or dumps a split group as the split manager asks.</summary>
        Public MustOverride Sub PerformSplitGroupAction(e As SplitGroupActionEventArgs)
        ''' <summary>Plays, cues or dumps a split break as the split manager asks.</summary>
        Public MustOverride Sub PerformSplitBreakAction(e As SplitBreakActionEventArgs)
    End Class
End Namespace

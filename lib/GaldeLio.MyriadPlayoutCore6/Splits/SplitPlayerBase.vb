Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>A player of one station's split breaks and groups, in this program or at a remote client.</summary>
    Public MustInherit Class SplitPlayerBase
        Public ReadOnly Property StationId As Integer

        Sub New(stationId As Integer)
            Me.StationId = stationId
        End Sub
    End Class
End Namespace

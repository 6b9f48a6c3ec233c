Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A timing point of an item, as an editor marks it on the waveform.</summary>
    Public Class MediaItemMarker
        Public Property TimingPoint As MediaItemTimingPointsEnum
        Public Property Position As TimeSpan
    End Class

    Partial Public Class MediaItem
        ''' <summary>The item's looping sections; the first is the loop the players play (LoopTiming).</summary>
        Public Property Loops As New List(Of MediaLoopTiming)
        ''' <summary>The markers of the item's timing points, made by CreateMarkersFromTiming.</summary>
        Public Property Markers As New List(Of MediaItemMarker)

        ''' <summary>Marks the start of the played length, the intro, its middle, the hook, the extro and each loop.</summary>
        Public Sub CreateMarkersFromTiming()
            Markers = New List(Of MediaItemMarker) From {
                New MediaItemMarker With {.TimingPoint = MediaItemTimingPointsEnum.MediaLength, .Position = MediaLength.Start},
                New MediaItemMarker With {.TimingPoint = MediaItemTimingPointsEnum.Intro, .Position = Intro.Start},
                New MediaItemMarker With {.TimingPoint = MediaItemTimingPointsEnum.Middle, .Position = Intro.Middle},
                New MediaItemMarker With {.TimingPoint = MediaItemTimingPointsEnum.Hook, .Position = Hook.Start},
                New MediaItemMarker With {.TimingPoint = MediaItemTimingPointsEnum.Extro, .Position = Extro.Start}}
            UpdateLoopMarkers()
        End Sub

        ''' <summary>Marks each loop's start again (the nth loop as LoopMarkersStart + n), and makes the first loop the one played.</summary>
        Public Sub UpdateLoopMarkers()
            Markers.RemoveAll(Function(m) m.TimingPoint >= MediaItemTimingPointsEnum.LoopMarkersStart)
            For i As Integer = 0 To Loops.Count - 1
                Markers.Add(New MediaItemMarker With {.TimingPoint = CType(MediaItemTimingPointsEnum.LoopMarkersStart + i, MediaItemTimingPointsEnum), .Position = Loops(i).Start})
            Next
            LoopTiming = Loops.FirstOrDefault()
        End Sub
    End Class
End Namespace

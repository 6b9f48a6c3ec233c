Imports GaldeLio.MyriadCore6
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A part of an item with its own now playing information (a show's songs), from Start for Length.</summary>
    Public Class MediaNowPlayingItem
        Public Property ItemType As MediaItemTypes
        Public Property ItemTitle As String
        Public Property Artists As New List(Of String)
        Public Property Start As TimeSpan
        Public Property Length As TimeSpan
    End Class

    ''' <summary>The item's own gain.</summary>
    Public Class MediaLevels
        Public Property CustomGaindB As Double?
    End Class

    Partial Public Class MediaItem
        ''' <summary>The kinds an item's content is compared with: an item that plays one of several related items.</summary>
        Public Enum ContentTypeEnum
            Multiple = MediaContentTypesEnum.MediaList
        End Enum

        Public Property ItemTitleId As Integer
        Public Property DisplayAs As String
        Public Property DisplayBy As String
        Public Property UseCustomColors As Boolean
        Public Property BackColor As Object
        ''' <summary>Error flags found when the item was read or checked.</summary>
        Public Property ItemStatus As Integer
        Public Property Levels As MediaLevels
        Public Property NowPlayingItems As List(Of MediaNowPlayingItem)
        ''' <summary>The media ids a list item plays, one at a time, and which of them plays next.</summary>
        Public Property RelatedMediaItems As New List(Of Integer)
        Public Property SelectedRelatedMediaItemIndex As Integer

        ''' <summary>The item as one line for messages: its id, title and artists.</summary>
        Public ReadOnly Property Summary As String
            Get
                Return If(ArtistNames.Count > 0, $"{MediaId} {Title} - {String.Join(", ", ArtistNames)}", $"{MediaId} {Title}")
            End Get
        End Property

        ''' <summary>Takes the length and timings of the related item now selected, when the item holds it.</summary>
        Public Sub UpdateTimingFromRelated()
            If SelectedRelatedMediaItemIndex < 0 OrElse SelectedRelatedMediaItemIndex >= RelatedMediaItems.Count Then Return
            Dim selectedId = RelatedMediaItems(SelectedRelatedMediaItemIndex)
            Dim related = RotationItems?.FirstOrDefault(Function(i) i.MediaId = selectedId)
            If related Is Nothing Then Return
            Duration = related.Duration
            MediaLength = New MediaTiming(related.MediaLength.Start, related.MediaLength.End)
            Intro = New MediaTiming(related.Intro.Start, related.Intro.End) With {.Middle = related.Intro.Middle}
            Extro = New MediaTiming(related.Extro.Start, related.Extro.End)
            Hook = New MediaTiming(related.Hook.Start, related.Hook.End)
        End Sub

        ''' <summary>The first note of the type that applies at atUtc (any time when not given); Nothing when none does.</summary>
        Public Function GetFirstAvailableNote(noteType As NoteType.NotesTypeEnum, Optional atUtc As Date? = Nothing) As MediaNote
            Dim at = If(atUtc, Date.UtcNow)
            Return Notes?.FirstOrDefault(Function(n) n.NoteType = noteType AndAlso (Not n.StartDateUtc.HasValue OrElse n.StartDateUtc.Value <= at) AndAlso (Not n.EndDateUtc.HasValue OrElse n.EndDateUtc.Value > at))
        End Function

        ''' <summary>Keeps the intro, hook and extro within the played part, and each part's end after its start.</summary>
        Public Sub CheckTimings()
            If Not MediaLength.HasLength Then Return
            For Each timing In {Intro, Hook, Extro}
                timing.Start = ToRange(timing.Start, MediaLength.Start, MediaLength.End)
                timing.End = ToRange(timing.End, timing.Start, MediaLength.End)
            Next
            Extro.End = MediaLength.End
        End Sub
    End Class
End Namespace

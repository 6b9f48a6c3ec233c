Imports GaldeLio.MyriadCore6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>An item a player can play: a file with its length, or a choice of items.</summary>
    Public Class MediaItem
        Public Property MediaId As Integer
        Public Property ContentType As MediaContentTypesEnum
        Public Property Title As String
        ''' <summary>The item's file: its MediaLocation, where the database and the resolver put it.</summary>
        <JsonIgnore>
        Public Property FileName As String
            Get
                Return MediaLocation
            End Get
            Set(value As String)
                MediaLocation = value
            End Set
        End Property
        Public Property Duration As TimeSpan
        ''' <summary>The part that repeats until the loop is completed, if any.</summary>
        Public Property LoopTiming As MediaTiming
        ''' <summary>The items a custom select item chooses from.</summary>
        Public Property RotationItems As List(Of MediaItem)

        Public Overrides Function ToString() As String
            Return $"{MediaId} {Title}"
        End Function
    End Class

    ''' <summary>A part of an item, from Start up to End (Zero: to the item's end).</summary>
    Partial Public Class MediaTiming
        Public Property Start As TimeSpan
        Public Property [End] As TimeSpan
    End Class

    ''' <summary>An entry of a media list: an item, or a pause where playing stops.</summary>
    Partial Public Class MediaListItem
        Public Property MediaItem As MediaItem
        Public Property IsPause As Boolean
    End Class

    ''' <summary>Items that a player plays one after the other.</summary>
    Partial Public Class MediaList
        Public Property MediaId As Integer
        Public Property Items As New List(Of MediaListItem)

        Public Sub AddItem(item As MediaListItem)
            Items.Add(item)
        End Sub

        Public Sub AddRange(newItems As IEnumerable(Of MediaListItem))
            Items.AddRange(newItems)
        End Sub

        Public Sub ClearItems()
            Items.Clear()
        End Sub

        Public Sub RemoveAllPauses()
            Items.RemoveAll(Function(i) i.IsPause)
        End Sub

        ''' <summary>Every entry, pauses included.</summary>
        Public ReadOnly Property FullCount As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>The list item whose related item the list plays, if any.</summary>
        Public Property ListMediaItem As MediaItem

        ''' <summary>The list as one item: the list item it plays, else its id with the first item's kind and title.</summary>
        Public ReadOnly Property SummaryMediaItem As MediaItem
            Get
                If ListMediaItem IsNot Nothing Then Return ListMediaItem
                Dim first = Items.FirstOrDefault(Function(i) i.MediaItem IsNot Nothing)?.MediaItem
                Return New MediaItem With {.MediaId = MediaId, .ContentType = If(first?.ContentType, MediaContentTypesEnum.eUnknown), .ItemType = If(first?.ItemType, MediaItemTypes.NotSet), .Title = first?.Title}
            End Get
        End Property
    End Class

    ''' <summary>A volume that a player takes on when the item reaches Position.</summary>
    Public Class VolumeChange
        Public Property Reference As Integer
        Public Property Position As TimeSpan
        Public Property Volume As Single
    End Class
End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.PlayHistory
    ''' <summary>An item that a player started playing.</summary>
    Partial Public Class PlayLogItem
        Public Property PlayerReference As Integer
        Public Property MediaId As Integer
        Public Property Title As String
        Public Property StartDateTimeUtc As DateTime
    End Class
End Namespace

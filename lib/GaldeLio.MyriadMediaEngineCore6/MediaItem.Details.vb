Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The details of a media item a Myriad database keeps: its file, descriptive fields, timing, notes, images and attributes.</summary>
    Partial Public Class MediaItem
        Public Property MediaLocation As String
        Public Property ItemType As MediaItemTypes
        Public Property IsSweeper As Boolean
        Public Property ArtistNames As New List(Of String)
        Public Property AlbumTitle As String
        Public Property ItemDescription As String
        Public Property FirstReleaseYear As Integer
        Public Property ExternalReference As String
        Public Property Intro As New MediaTiming
        ''' <summary>From where the item's ending starts (Start) to the end of its audio.</summary>
        Public Property Extro As New MediaTiming
        Public Property Hook As New MediaTiming
        ''' <summary>The part of the file that is played: from its trimmed start to its trimmed end.</summary>
        Public Property MediaLength As New MediaTiming
        Public Property StartDateUtc As Date?
        Public Property EndDateUtc As Date?
        Public Property ISRC As String
        Public Property Composer As String
        Public Property Publisher As String
        Public Property RecordLabel As String
        Public Property RecordingNumber As String
        Public Property CopyrightTitle As String
        Public Property CopyrightCustom2 As String
        Public Property SchedulingInhibited As Boolean
        Public Property Ending As MediaEndingEnum
        Public Property Attributes As New List(Of ItemAttribute)
        ''' <summary>Values of the database's custom media fields (table MediaCustomFieldTypes), by field Id.</summary>
        Public Property CustomFields As New Dictionary(Of Integer, String)
        Public Property Notes As New List(Of MediaNote)
        Public Property HasNotes As Boolean
        Public Property LastModifiedDateTime As Date?
        Public Property ContentExists As ContentExistsEnum
        Public Property AudioFormat As AudioFormat
        Private _ImageLocations As New List(Of MediaImage)

        ''' <summary>The item's length (its Duration).</summary>
        Public Property TotalLength As TimeSpan
            Get
                Return Duration
            End Get
            Set(value As TimeSpan)
                Duration = value
            End Set
        End Property

        Public ReadOnly Property HasLength As Boolean
            Get
                Return Duration > TimeSpan.Zero
            End Get
        End Property

        Public ReadOnly Property ImageLocations As List(Of MediaImage)
            Get
                Return _ImageLocations
            End Get
        End Property

        Public Sub SetImageLocations(images As IEnumerable(Of MediaImage))
            _ImageLocations = New List(Of MediaImage)(images)
        End Sub

        ''' <summary>Sets ContentExists from whether the item's file is there.</summary>
        Public Sub CheckContentExists()
            ContentExists = If(Not String.IsNullOrEmpty(MediaLocation) AndAlso IO.File.Exists(MediaLocation), ContentExistsEnum.OK, ContentExistsEnum.No)
        End Sub
    End Class
End Namespace

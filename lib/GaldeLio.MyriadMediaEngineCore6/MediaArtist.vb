Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>One of a media item's artists: its name is the item's ArtistNames entry at its index.</summary>
    Public Class MediaArtist
        Private ReadOnly _Names As List(Of String)
        Private ReadOnly _Index As Integer

        Public Sub New(names As List(Of String), index As Integer)
            _Names = names
            _Index = index
        End Sub

        Public Property ArtistId As Integer

        Public Property ArtistName As String
            Get
                Return _Names(_Index)
            End Get
            Set(value As String)
                _Names(_Index) = value
            End Set
        End Property
    End Class
End Namespace

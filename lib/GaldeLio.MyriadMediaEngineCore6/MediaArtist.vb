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

    ''' <summary>A media item's artists, one for each of its ArtistNames; clearing them clears the names.</summary>
    Public Class MediaArtistList
        Inherits ObjectModel.Collection(Of MediaArtist)

        Private ReadOnly _Names As List(Of String)

        Public Sub New(names As List(Of String))
            MyBase.New(names.Select(Function(name, index) New MediaArtist(names, index)).ToList)
            _Names = names
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _Names.Clear()
        End Sub
    End Class
End Namespace

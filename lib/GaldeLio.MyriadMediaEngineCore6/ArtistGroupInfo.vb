Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A group of artists (e.g. a band and its members) kept apart when scheduling.</summary>
    Public Class ArtistGroupInfo
        Public Property GroupId As Integer
        Public Property Name As String
        Public Property ArtistNames As New List(Of String)
    End Class
End Namespace

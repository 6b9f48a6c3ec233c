Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A named group of artists kept apart when scheduling; a deleted group keeps its ID until restored.</summary>
    Public Class ArtistGroupInfo
        Public Property ArtistGroupId As Integer
        Public Property ArtistGroupName As String
        Public Property ItemStatus As ItemStatusFlags

        Public Sub New(artistGroupId As Integer, artistGroupName As String)
            Me.ArtistGroupId = artistGroupId
            Me.ArtistGroupName = artistGroupName
        End Sub

        Public ReadOnly Property IsDeleted As Boolean
            Get
                Return (ItemStatus And ItemStatusFlags.Deleted) <> 0
            End Get
        End Property
    End Class
End Namespace

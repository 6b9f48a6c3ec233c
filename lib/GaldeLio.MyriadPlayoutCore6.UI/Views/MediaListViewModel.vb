Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A media list as a view shows it: the list its player plays.</summary>
    Public Class MediaListViewModel
        Public ReadOnly Property MediaListPlayer As MediaListPlayer

        Sub New(player As MediaListPlayer)
            MediaListPlayer = player
        End Sub

        Public ReadOnly Property MediaList As MediaList
            Get
                Return MediaListPlayer?.MediaList
            End Get
        End Property
    End Class
End Namespace

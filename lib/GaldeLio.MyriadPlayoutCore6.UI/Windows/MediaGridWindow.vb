Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A station's media grid in a window of its own.</summary>
    Public Class MediaGridWindow
        Inherits Window

        Public ReadOnly Property MediaGridView As New MediaGridView

        Sub New()
            Title = MediaGridView.TileTitle
            Content = MediaGridView
        End Sub
    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The auto player's player tile.</summary>
    Public Class APPlayerView
        Inherits ViewTileBase

    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media browser tile: a station's media items, browsed by category.</summary>
    Public Class MediaBrowserView
        Inherits ViewTileBase

    End Class
End Namespace

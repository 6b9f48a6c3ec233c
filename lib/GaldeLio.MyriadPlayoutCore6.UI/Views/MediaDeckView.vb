Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media deck tile: the media the engine's deck holds.</summary>
    Public Class MediaDeckView
        Inherits ViewTileBase

    End Class
End Namespace

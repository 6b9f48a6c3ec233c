Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The quick play tile: media found and played at once.</summary>
    Public Class QuickPlayView
        Inherits ViewTileBase

    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The clock tile: the time now.</summary>
    Public Class ClockView
        Inherits ViewTileBase

    End Class
End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A point of an item's volume envelope, as log items keep them.</summary>
    Public Class MediaVolumePoint
    End Class
End Namespace

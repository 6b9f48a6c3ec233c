Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A list of media items, as read from a database.</summary>
    Public Class MediaItems
        Inherits List(Of MediaItem)
    End Class
End Namespace

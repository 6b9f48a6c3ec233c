Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaItem
        ''' <summary>
        ''' The colours items are shown in when they have none of their own (WPF Color values, held
        ''' as Object so media items load where WPF does not run).
        ''' </summary>
        Public Shared Property DefaultBackColor As Object
        Public Shared Property DefaultTextColor As Object
    End Class
End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaItem
        ''' <summary>
        ''' The script a command item runs; edited in the playout program's command editor.
        ''' </summary>
        Public Property CommandText As String = ""
    End Class
End Namespace

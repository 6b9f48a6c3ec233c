Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaTiming
        ''' <summary>For a loop: completing it goes straight to its end rather than playing the loop out.</summary>
        Public Property JumpToEnd As Boolean
    End Class
End Namespace

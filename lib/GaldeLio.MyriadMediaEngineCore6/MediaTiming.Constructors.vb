Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaTiming
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Does the same as SetStartAndEnd. End is stored as given, Zero included, and is not
        ''' checked against Start.
        ''' </summary>
        Public Sub New(start As TimeSpan, [end] As TimeSpan)
            Me.Start = start
            Me.End = [end]
        End Sub
    End Class
End Namespace

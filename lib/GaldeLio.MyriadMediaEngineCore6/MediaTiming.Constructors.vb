Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaTiming
        Public Sub New()
        End Sub

        Public Sub New(start As TimeSpan, finish As TimeSpan)
            Me.Start = start
            Me.Finish = finish
        End Sub
    End Class
End Namespace

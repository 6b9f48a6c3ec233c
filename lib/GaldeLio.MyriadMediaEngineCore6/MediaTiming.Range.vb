Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaTiming
        ''' <summary>A point within the part (an intro's talk-up point).</summary>
        Public Property Middle As TimeSpan

        ''' <summary>
        ''' End minus Start as stored, so an End of Zero (to the item's end) gives a negative value:
        ''' Start 5s and End 0 give -5s.
        ''' </summary>
        Public ReadOnly Property Length As TimeSpan
            Get
                Return [End] - Start
            End Get
        End Property

        ''' <summary>
        ''' False for a zero or negative Length, so a part whose End is Zero reports no length.
        ''' </summary>
        Public ReadOnly Property HasLength As Boolean
            Get
                Return Length > TimeSpan.Zero
            End Get
        End Property

        Public Sub SetStartAndEnd(start As TimeSpan, [end] As TimeSpan)
            Me.Start = start
            Me.End = [end]
        End Sub
    End Class
End Namespace

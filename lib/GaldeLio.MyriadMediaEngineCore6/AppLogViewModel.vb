Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>What a window shows of an activity log.</summary>
    Public Class AppLogViewModel
        Public ReadOnly Property Log As AppLogList

        Public Sub New(log As AppLogList)
            Me.Log = log
        End Sub
    End Class
End Namespace

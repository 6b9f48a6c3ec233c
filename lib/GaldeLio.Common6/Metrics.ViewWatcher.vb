Namespace GaldeLio.Common6
    Partial Public Class Metrics
        ''' <summary>Tracks the events of one view tile.</summary>
        Public Class ViewWatcher
            Inherits ObjectWatcher

            Sub New(view As Object)
                MyBase.New(view)
            End Sub
        End Class
    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The segue editor's status changed: sent to the program's notifier, which sets the segue status lines.</summary>
    Public Class SegueStatusChangeNotificationMessage
        Public ReadOnly Property Status As SegueEditor.StatusEnum

        Public Sub New(status As SegueEditor.StatusEnum)
            Me.Status = status
        End Sub
    End Class
End Namespace

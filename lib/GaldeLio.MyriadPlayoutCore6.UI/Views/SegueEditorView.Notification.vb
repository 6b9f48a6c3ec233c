Namespace GaldeLio.MyriadPlayoutCore6.UI
    Partial Public Class SegueEditorView
        Implements IViewTileNotification

        ''' <summary>
        ''' Set up through IViewTileNotification, so the program can subscribe this tile to
        ''' notifications.
        ''' </summary>
        Public ReadOnly Property EventSubscriber As New EventSubscriber Implements IViewTileNotification.EventSubscriber

        ''' <summary>
        ''' Raised for the program's notifier; SendStatusNotification is the only sender here.
        ''' </summary>
        Public Event SendEventNotification(sender As IViewTileNotification, notification As EventNotificationStructure) Implements IViewTileNotification.SendEventNotification

        ''' <summary>Tells the program (through its notifier) that the segue's status changed.</summary>
        Friend Sub SendStatusNotification(status As SegueEditor.StatusEnum)
            ' Each message carries the SegueEditor source and the new status. SetStatus calls this
            ' only when the status actually changes, so repeats are never sent.
            RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.SegueEditor, New SegueStatusChangeNotificationMessage(status)))
        End Sub
    End Class
End Namespace

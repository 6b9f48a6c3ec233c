Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Receives the notifications of one notifier and raises each as OnNextEvent.</summary>
    Public Class EventSubscriber
        Implements IObserver(Of EventNotificationStructure)

        Public Class OnNextEventEventArgs
            Inherits EventArgs

            Public ReadOnly Property Notification As EventNotificationStructure

            Public Sub New(notification As EventNotificationStructure)
                Me.Notification = notification
            End Sub
        End Class

        ''' <summary>
        ''' Raised synchronously from OnNext, so handlers run on whichever thread the notifier uses
        ''' to deliver the notification.
        ''' </summary>
        Public Event OnNextEvent(sender As EventSubscriber, e As OnNextEventEventArgs)

        ''' <summary>
        ''' The handle returned by the notifier's Subscribe; Nothing while not subscribed or after
        ''' the notifier completes.
        ''' </summary>
        Private _Subscription As IDisposable

        Public Sub Subscribe(notifier As EventNotifier)
            ' Drops any earlier subscription first, so subscribing again, even to the same
            ' notifier, never delivers each notification twice.
            Unsubscribe()
            If notifier IsNot Nothing Then _Subscription = notifier.Subscribe(Me)
        End Sub

        Public Sub Unsubscribe()
            _Subscription?.Dispose()
            _Subscription = Nothing
        End Sub

        Public Sub OnNext(value As EventNotificationStructure) Implements IObserver(Of EventNotificationStructure).OnNext
            RaiseEvent OnNextEvent(Me, New OnNextEventEventArgs(value))
        End Sub

        Public Sub OnError([error] As Exception) Implements IObserver(Of EventNotificationStructure).OnError
        End Sub

        Public Sub OnCompleted() Implements IObserver(Of EventNotificationStructure).OnCompleted
            ' The notifier has finished, so the handle is only dropped; a later Unsubscribe then
            ' disposes nothing.
            _Subscription = Nothing
        End Sub
    End Class
End Namespace

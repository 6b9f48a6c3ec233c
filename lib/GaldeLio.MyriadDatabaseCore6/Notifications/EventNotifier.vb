Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The program's notifier: every notification sent reaches each subscriber.</summary>
    Public Class EventNotifier
        Implements IObservable(Of EventNotificationStructure)

        ''' <summary>
        ''' Guarded by locking on the list itself, both here and in Observers and
        ''' Unsubscriber.Dispose.
        ''' </summary>
        Private ReadOnly _Observers As New List(Of IObserver(Of EventNotificationStructure))

        Public Function Subscribe(observer As IObserver(Of EventNotificationStructure)) As IDisposable Implements IObservable(Of EventNotificationStructure).Subscribe
            SyncLock _Observers
                ' An observer already in the list isn't added twice, so it receives each
                ' notification once. Each call still returns its own Unsubscriber, and disposing
                ' any of them removes the observer.
                If Not _Observers.Contains(observer) Then _Observers.Add(observer)
            End SyncLock
            Return New Unsubscriber(Me, observer)
        End Function

        Public Sub SendNotification(notification As EventNotificationStructure)
            ' Works on a snapshot taken under the lock, so OnNext runs outside it and a handler
            ' may subscribe or unsubscribe without deadlocking.
            For Each observer In Observers()
                observer.OnNext(notification)
            Next
        End Sub

        ''' <summary>Tells every subscriber that no more notifications come, and lets them go.</summary>
        Public Sub Shutdown()
            ' The snapshot is taken before clearing, so each subscriber present at that moment
            ' receives OnCompleted once.
            Dim all = Observers()
            SyncLock _Observers
                _Observers.Clear()
            End SyncLock
            For Each observer In all
                observer.OnCompleted()
            Next
        End Sub

        Private Function Observers() As IObserver(Of EventNotificationStructure)()
            SyncLock _Observers
                Return _Observers.ToArray()
            End SyncLock
        End Function

        Private Class Unsubscriber
            Implements IDisposable

            Private ReadOnly _Notifier As EventNotifier
            Private ReadOnly _Observer As IObserver(Of EventNotificationStructure)

            Public Sub New(notifier As EventNotifier, observer As IObserver(Of EventNotificationStructure))
                _Notifier = notifier
                _Observer = observer
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                SyncLock _Notifier._Observers
                    ' Removing an observer that is no longer in the list, such as after Shutdown
                    ' or a second Dispose, changes nothing.
                    _Notifier._Observers.Remove(_Observer)
                End SyncLock
            End Sub
        End Class
    End Class
End Namespace

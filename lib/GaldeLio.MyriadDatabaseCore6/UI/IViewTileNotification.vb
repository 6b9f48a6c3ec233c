Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A station tile that takes part in the program's notifications: its subscriber is subscribed
    ''' to the program's notifier, and what it sends is passed on to every subscriber.
    ''' </summary>
    Public Interface IViewTileNotification
        Inherits IViewTileStation

        ReadOnly Property EventSubscriber As EventSubscriber
        Event SendEventNotification(sender As IViewTileNotification, notification As EventNotificationStructure)
    End Interface
End Namespace

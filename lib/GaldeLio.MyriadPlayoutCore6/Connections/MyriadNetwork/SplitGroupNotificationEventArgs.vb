Namespace GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
    ''' <summary>A notice about a split group from a split manager.</summary>
    Public Class SplitGroupNotificationEventArgs
        Inherits EventArgs
    End Class
End Namespace

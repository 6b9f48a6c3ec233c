Namespace GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
    ''' <summary>The split breaks a split manager reports.</summary>
    Public Class SplitBreakInfoEventArgs
        Inherits EventArgs
    End Class
End Namespace

Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks

Namespace GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
    ''' <summary>The split breaks a split manager reports.</summary>
    Public Class SplitBreakInfoEventArgs
        Inherits EventArgs

        Public Property Breaks As New List(Of AdvertBreak)
    End Class
End Namespace

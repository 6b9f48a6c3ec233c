Imports GaldeLio.MyriadCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
    ''' <summary>The split groups a split manager reports, all of them or a part.</summary>
    Public Class SplitGroupInfoEventArgs
        Inherits EventArgs

        Public Property GroupInfos As New List(Of SplitGroup)
        Public Property AllGroupsIncluded As Boolean
    End Class
End Namespace

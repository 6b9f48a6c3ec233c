Namespace GaldeLio.MyriadCore6.Connections
    ''' <summary>A split manager's or split player's status, passed on to the split controller and set by a remote split player.</summary>
    Public Class SplitStatus
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LocationInfo
        ''' <summary>The location's audio engine can hand its log's playback over to another location.</summary>
        Public Property HasQaeSmartTransferMode As Boolean
        ''' <summary>The location is shown to remote control programs.</summary>
        Public Property ShowInRemote As Boolean
    End Class
End Namespace

Imports GaldeLio.Common6

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>What the sync library shares with the program that uses it.</summary>
    Public NotInheritable Class SyncCoreShared
        Private Sub New()
        End Sub

        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub
    End Class
End Namespace

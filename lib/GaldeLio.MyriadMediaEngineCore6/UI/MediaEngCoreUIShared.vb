Imports GaldeLio.Common6

Namespace GaldeLio.MyriadMediaEngineCore6.UI
    ''' <summary>The debug settings of the media engine's windows.</summary>
    Public NotInheritable Class MediaEngCoreUIShared
        Private Sub New()
        End Sub

        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub
    End Class
End Namespace

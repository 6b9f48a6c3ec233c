Namespace GaldeLio.Common6
    ''' <summary>This library's debug settings.</summary>
    Public NotInheritable Class CommonShared
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This stays Nothing until SetDebugMode or a direct set stores a config. SetDebugMode does
        ''' nothing but assign it.
        ''' </summary>
        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub
    End Class
End Namespace

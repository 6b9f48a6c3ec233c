Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The debug settings of the playout library's windows.</summary>
    Partial Public NotInheritable Class PlayoutCoreUIShared
        ''' <summary>
        ''' The private constructor stops instances, so the class only carries shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Property DebugConfig As DebugConfig

        ''' <summary>
        ''' The same as setting DebugConfig directly: the last call wins for all code that reads the
        ''' shared property.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub
    End Class
End Namespace

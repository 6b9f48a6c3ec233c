Namespace GaldeLio.Common6
    Partial Public Module BRRegistry
        ''' <summary>When a program shows its version history at start (registry value ShowVersionHistoryOnStartup).</summary>
        Public Enum GetVersionHistoryOnStartup
            GetVersionHistoryOnStartupOff = 0
            GetVersionHistoryOnStartupWhenChanged = 1
            GetVersionHistoryOnStartupAlways = 2
        End Enum
    End Module
End Namespace

Namespace GaldeLio.Common6.UI
    ''' <summary>Settings this library shares with the program that uses it.</summary>
    Partial Public Module CommonUIShared
        ''' <summary>The level this library writes its own debug lines at.</summary>
        Public Property DebugMode As DebugMode

        ''' <summary>Takes the program's debug level, made by InitDebug.</summary>
        Public Sub SetDebugMode(config As DebugConfig)
            DebugMode = config.DebugMode
        End Sub
    End Module
End Namespace

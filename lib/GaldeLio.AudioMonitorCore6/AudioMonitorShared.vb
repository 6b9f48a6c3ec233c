Imports GaldeLio.Common6

Namespace GaldeLio.AudioMonitorCore6
    ''' <summary>The audio monitor library's debug settings.</summary>
    Public NotInheritable Class AudioMonitorShared
        ''' <summary>
        ''' A private constructor: the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Nothing until SetDebugMode is first called.
        ''' </summary>
        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            ' Keeps the given config itself; a later call replaces it.
            DebugConfig = config
        End Sub
    End Class
End Namespace

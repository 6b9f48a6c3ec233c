Namespace GaldeLio.Common6
    ''' <summary>
    ''' The program's debug settings, made by InitDebug and handed to each library's SetDebugMode.
    ''' </summary>
    Public Class DebugConfig
        Public Property DebugMode As DebugMode
    End Class
End Namespace

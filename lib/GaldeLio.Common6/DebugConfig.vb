Namespace GaldeLio.Common6
    ''' <summary>
    ''' The program's debug settings, made by InitDebug and handed to each library's SetDebugMode.
    ''' </summary>
    Public Class DebugConfig
        Public Property DebugMode As DebugMode
        ''' <summary>The level the user chose in the settings, over what the command line asked.</summary>
        Public Property ForceDebugMode As DebugMode
        ''' <summary>The user's choice of writing debug lines in the background, from the settings.</summary>
        Public Property AsynchronousWriteMode As Boolean
    End Class
End Namespace

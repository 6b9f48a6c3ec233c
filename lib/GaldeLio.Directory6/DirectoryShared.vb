Imports GaldeLio.Common6

Namespace GaldeLio.Directory6
    ''' <summary>The directory library's debug settings.</summary>
    Public NotInheritable Class DirectoryShared
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This is shared, so one setting holds for the whole process, and SetDebugMode simply
        ''' replaces it.
        ''' </summary>
        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub
    End Class
End Namespace

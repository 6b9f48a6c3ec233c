Imports GaldeLio.Common6

Namespace GaldeLio.Directory6.UI
    ''' <summary>What the directory window library shares with the program that uses it.</summary>
    Public NotInheritable Class DirectoryUIShared
        Private Sub New()
        End Sub

        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub
    End Class
End Namespace

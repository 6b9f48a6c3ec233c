Imports GaldeLio.Common6

Namespace GaldeLio
    ''' <summary>The hardware libraries' debug entries.</summary>
    Public NotInheritable Class Hardware6
        Private Sub New()
        End Sub

        ''' <summary>Switches the hardware entries (DebugMode.Hardware) on; with no name they go to the program's own debug log.</summary>
        Public Shared Sub InitDebug(debugName As String)
            EnableDebugMode(DebugMode.Hardware, True)
            If debugName > "" Then Append($"Hardware debug: {debugName}", DebugMode.Hardware)
        End Sub
    End Class
End Namespace

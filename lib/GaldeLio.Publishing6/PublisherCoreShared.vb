Imports GaldeLio.Common6

Namespace GaldeLio.Publishing6
    ''' <summary>The publishing library's debug settings.</summary>
    Public NotInheritable Class PublisherCoreShared
        Private Sub New()
        End Sub

        Public Shared Property DebugConfig As DebugConfig

        ''' <summary>
        ''' DebugConfig stays Nothing until this is called; it is shared, so one call sets it for
        ''' the whole process.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub
    End Class
End Namespace

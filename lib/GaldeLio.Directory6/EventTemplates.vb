Namespace GaldeLio.Directory6
    ''' <summary>The areas and kinds of activity events the programs record.</summary>
    Public NotInheritable Class EventTemplates
        Private Sub New()
        End Sub

        Public Enum CommonApplicationAreaEnum
            None = 0
            PlayoutSystem = 1
        End Enum

        Public Enum CommonActivityEventIdEnum
            None = 0
            ApplicationStarted = 1
            PlayoutSystem_Configured = 2
            ApplicationClosed = 3
        End Enum
    End Class
End Namespace

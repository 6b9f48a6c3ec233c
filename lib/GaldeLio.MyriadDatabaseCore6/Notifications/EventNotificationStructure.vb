Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A notification passed between the program's parts: where it comes from and its message.</summary>
    Public Class EventNotificationStructure
        Public Enum SourceEnum
            Database
            MediaWallClient
            Quickrecorder
            SegueEditor
        End Enum

        Public ReadOnly Property Source As SourceEnum
        Public ReadOnly Property Message As Object

        Public Sub New(source As SourceEnum, message As Object)
            Me.Source = source
            Me.Message = message
        End Sub
    End Class

    ''' <summary>A media item was recorded and saved.</summary>
    Public Class RecordingSavedNotificationMessage
        Public ReadOnly Property MediaId As Integer

        Public Sub New(mediaId As Integer)
            Me.MediaId = mediaId
        End Sub
    End Class
End Namespace

Namespace GaldeLio.Directory6
    ''' <summary>The area of a program an activity event is about.</summary>
    Public Enum ApplicationAreaEnum
        Playout = EventTemplates.CommonApplicationAreaEnum.PlayoutSystem
    End Enum

    ''' <summary>The kinds of activity events the directory records beside the common ones.</summary>
    Public Enum DirectoryEventIDEnum
        MediaLibraryActivity = 4
    End Enum

    Partial Public Class EventItem
        ''' <summary>The event ids of system events.</summary>
        Public NotInheritable Class SystemConstants
            Private Sub New()
            End Sub

            Public Const SettingsChanged_SS As Integer = 5
        End Class

        ''' <summary>The areas a system event's id is about.</summary>
        Public NotInheritable Class IdFields
            Private Sub New()
            End Sub

            Public Enum SettingsType
                MediaEngine = 2
            End Enum
        End Class

        ''' <summary>An event with notes and, where given, further details after them.</summary>
        Public Sub New(eventId As Integer, applicationAreaId As Integer, notes As String, details As String, status As DirectoryEventStatusEnum)
            Me.New(eventId, applicationAreaId, If(String.IsNullOrEmpty(details), notes, $"{notes} {details}"), status)
        End Sub
    End Class
End Namespace

Namespace GaldeLio.Directory6
    ''' <summary>The kinds of activity event by what they are about.</summary>
    Public Enum DirectoryEventClassificationEnum
        System = 1
    End Enum

    ''' <summary>What within its kind an activity event is about.</summary>
    Public Enum DirectoryEventSubClassificationEnum
        StationSettings = 1
    End Enum
End Namespace

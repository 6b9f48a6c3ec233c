Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>What a note of a media item is for.</summary>
    Public Class NoteType
        Public Enum NotesTypeEnum
            Notes
            NotesInfo
            FreeForm
            AiScript
        End Enum
    End Class
End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A note kept with a media item: comments, or information (e.g. DAB text).</summary>
    Public Class MediaNote
        Public Property Notes As String
        Public Property NoteType As NoteType.NotesTypeEnum
        ''' <summary>When (UTC) the note applies from and until; Nothing: always.</summary>
        Public Property StartDateUtc As Date?
        Public Property EndDateUtc As Date?

        Public Sub New()
        End Sub

        Public Sub New(text As String, Optional noteType As NoteType.NotesTypeEnum = MyriadMediaEngineCore6.NoteType.NotesTypeEnum.Notes)
            Me.Notes = text
            Me.NoteType = noteType
        End Sub
    End Class
End Namespace

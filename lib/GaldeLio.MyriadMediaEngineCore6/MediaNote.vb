Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A note kept with a media item: comments, or information (e.g. DAB text).</summary>
    Public Class MediaNote
        Public Property Text As String
        Public Property NoteType As NoteType.NotesTypeEnum

        Public Sub New()
        End Sub

        Public Sub New(text As String, Optional noteType As NoteType.NotesTypeEnum = MyriadMediaEngineCore6.NoteType.NotesTypeEnum.Notes)
            Me.Text = text
            Me.NoteType = noteType
        End Sub
    End Class
End Namespace

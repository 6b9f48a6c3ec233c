Namespace Commands
	Partial Public Class Processor
		''' <summary>
		''' The placeholders of a chat message that name the next item ({NextTitle}, {NextArtist}, as
		''' the voice link script fills them in); where they are left, the message asks for the next
		''' song's information instead.
		''' </summary>
		Private Shared ReadOnly NextItemPrefixes As String() = {"{NextTitle}", "{NextArtist}"}
	End Class
End Namespace

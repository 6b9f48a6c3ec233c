' Describes one sync operation: what kind of action it is, a source path and, where the action
' needs one, a destination path.
Imports GaldeLio.MyriadSyncCore6

<DebuggerDisplay("Action:{Action} Source:{Source} Destination:{Destination}")>
Public Class SyncAction
	Public Property Action As SyncActionEnum
	Public Property Source As String
	Public Property Destination As String

	''' <summary>
	''' This overload leaves Destination as Nothing.
	''' </summary>
	Public Sub New(theAction As SyncActionEnum, theSource As String)
		Action = theAction
		Source = theSource
	End Sub

	Public Sub New(theAction As SyncActionEnum, theSource As String, theDestination As String)
		Action = theAction
		Source = theSource
		Destination = theDestination
	End Sub
End Class

' Defines what a source playout system must implement to import media items.
' PromptForDataSourceAsync yields an ImportDataSourceInfoBase, which is the type
' ImportAttributeNamesAsync and ImportMediaItemsAsync take. The media import also takes an
' ImportMediaParams ID range. Both the system and its data-source info raise PropertyChanged so
' bound views can refresh.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports System.ComponentModel
''' <summary>
''' Base type to assist with fetching Media Items and then upgrading them to MR6
''' </summary>
Public MustInherit Class SourcePlayoutSystemBase : Implements INotifyPropertyChanged
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Metrics As New ObjectWatcher(Me)
	''' <summary>
	''' Subclasses call this with the changed property's name. If no handler is attached, RaiseEvent
	''' does nothing.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub
	Public MustOverride Function PromptForDataSourceAsync(parentWindow As Windows.Window, silentMode As Boolean) As Threading.Tasks.Task(Of ImportDataSourceInfoBase)
	Public MustOverride Function ImportAttributeNamesAsync(parentWindow As Windows.Window, sourceBase As ImportDataSourceInfoBase) As Task(Of Boolean)
	Public MustOverride Function ImportMediaItemsAsync(parentWindow As Windows.Window, sourceBase As ImportDataSourceInfoBase, params As ImportMediaParams, silentMode As Boolean) As Threading.Tasks.Task(Of Integer)

	Public MustInherit Class ImportDataSourceInfoBase : Implements INotifyPropertyChanged
		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
		''' <summary>
		''' A public field, so replacing it raises no PropertyChanged.
		''' </summary>
		Public Progress As ProgressClass
		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub
		Public MustOverride ReadOnly Property Caption As String

	End Class


	Public Class ImportMediaParams
		Public StartMediaID As Integer
		Public EndMediaID As Integer
	End Class
End Class

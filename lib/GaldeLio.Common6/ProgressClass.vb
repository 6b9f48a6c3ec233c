Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading

Namespace GaldeLio.Common6
    ''' <summary>
    ''' The progress of a long job, as a list of actions. The Current* members act on the last
    ''' action added; a progress window shows the list and offers Cancel through
    ''' CancellationTokenSource.
    ''' </summary>
    Public Class ProgressClass
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The last item is the current action. CurrentAction and AddAction lock on this collection
        ''' while reading or adding.
        ''' </summary>
        Public ReadOnly Property Actions As New ObservableCollection(Of ProgressItem)
        Public Property MultiLine As Boolean
        Public Property MultiLineCaption As String
        Public Property ShowCancel As Boolean
        Public Property ShowSuccess As Boolean
        Public Property CancellationTokenSource As New CancellationTokenSource
        ''' <summary>Called by TriggerProgressCallback with this object and the value given.</summary>
        Public Property ProgressCallback As Func(Of ProgressClass, Object, Boolean)

        Public ReadOnly Property CurrentAction As ProgressItem
            Get
                SyncLock Actions
                    ' Reading the current action of an empty list adds a blank item, so this
                    ' getter can change Actions. After the first read the list is never empty.
                    If Actions.Count = 0 Then Actions.Add(New ProgressItem)
                    Return Actions(Actions.Count - 1)
                End SyncLock
            End Get
        End Property

        Public Function AddAction(caption As String) As ProgressItem
            ' The item is built outside the lock, and only the Add is guarded.
            Dim item As New ProgressItem With {.Caption = caption}
            SyncLock Actions
                Actions.Add(item)
            End SyncLock
            ' Raised after the lock is released. The Current* properties get no notification of
            ' their own.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CurrentAction)))
            Return item
        End Function

        Public Property CurrentActionCaption As String
            Get
                Return CurrentAction.Caption
            End Get
            Set(value As String)
                ' ProgressClass raises no event of its own when the caption changes.
                CurrentAction.Caption = value
            End Set
        End Property

        Public Property CurrentActionProgress As Double
            Get
                Return CurrentAction.Progress
            End Get
            Set(value As Double)
                ' The old value is read first so that the event can carry both old and new values.
                Dim oldValue = CurrentAction.Progress
                CurrentAction.Progress = value
                ' The comparison is exact. Setting 0.5 over 0.5 raises nothing, while 0.5 to 0.6
                ' raises the event with OldValue 0.5 and NewValue 0.6.
                If value <> oldValue Then RaiseEvent CurrentProgressChangedEvent(Me, New ProgressChangedEventArgs(oldValue, value))
            End Set
        End Property

        Public Property CurrentActionSuccess As ProgressItem.SuccessEnum
            Get
                Return CurrentAction.Success
            End Get
            Set(value As ProgressItem.SuccessEnum)
                ' As with the caption, ProgressClass raises no event here.
                CurrentAction.Success = value
            End Set
        End Property

        ''' <summary>Hands value to ProgressCallback; False when there is none.</summary>
        Public Function TriggerProgressCallback(value As Object) As Boolean
            ' Copying the callback to a local keeps it from changing to Nothing between the check
            ' and the call.
            Dim callback = ProgressCallback
            ' Returns False when no callback is set, otherwise whatever the callback returns.
            Return callback IsNot Nothing AndAlso callback(Me, value)
        End Function
    End Class
End Namespace

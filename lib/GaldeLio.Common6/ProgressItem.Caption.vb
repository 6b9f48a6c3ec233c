Namespace GaldeLio.Common6
    Partial Public Class ProgressItem
        Public Sub New()
        End Sub

        Public Sub New(caption As String)
            ' This goes through the property setter, so PropertyChanged is raised for Caption.
            Me.Caption = caption
        End Sub
    End Class

    Partial Public Class ProgressClass
        ''' <summary>Adds an action made beforehand, so its caller can update it directly.</summary>
        Public Function AddAction(item As ProgressItem) As ProgressItem
            ' The add is serialized with any other code that locks Actions; the CurrentAction
            ' notice is raised only after the lock is released.
            SyncLock Actions
                Actions.Add(item)
            End SyncLock
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(CurrentAction)))
            Return item
        End Function
    End Class
End Namespace

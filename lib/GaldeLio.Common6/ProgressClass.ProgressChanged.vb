Namespace GaldeLio.Common6
    Partial Public Class ProgressClass
        ''' <summary>The current action's progress, before and after a change.</summary>
        Public Class ProgressChangedEventArgs
            Inherits EventArgs

            Public ReadOnly Property OldValue As Double
            Public ReadOnly Property NewValue As Double

            Public Sub New(oldValue As Double, newValue As Double)
                Me.OldValue = oldValue
                Me.NewValue = newValue
            End Sub
        End Class

        ''' <summary>Raised when the current action's progress changes.</summary>
        Public Event CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressChangedEventArgs)
    End Class
End Namespace

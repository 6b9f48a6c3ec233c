Namespace GaldeLio.MyriadMediaEditorCore6.UI
    ''' <summary>A button of a timing editor: it stands for one point (TimingParam) of the editor's timing.</summary>
    Public Class MediaTimingEditorControl
        Inherits Button

        ''' <summary>A point of the timing moved by a nudge, from OldValue to NewValue.</summary>
        Public Class NudgePlayTimingEventArgs
            Inherits EventArgs

            Public ReadOnly Property OldValue As TimeSpan
            Public ReadOnly Property NewValue As TimeSpan

            Public Sub New(oldValue As TimeSpan, newValue As TimeSpan)
                Me.OldValue = oldValue
                Me.NewValue = newValue
            End Sub
        End Class

        Public Property TimingParam As TimingParamEnum
        Public Property MediaTiming As MediaTimingEditor
    End Class
End Namespace

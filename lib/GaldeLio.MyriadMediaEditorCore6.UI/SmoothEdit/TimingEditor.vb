Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    ''' <summary>The timing editors an editor can have selected.</summary>
    Public NotInheritable Class TimingEditor
        Private Sub New()
        End Sub

        ''' <summary>No timing editor selected.</summary>
        Public Shared ReadOnly Property None As MediaTimingEditor = Nothing
    End Class
End Namespace

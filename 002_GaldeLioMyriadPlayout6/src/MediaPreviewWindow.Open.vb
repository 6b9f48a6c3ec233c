Partial Public Class MediaPreviewWindow
    ''' <summary>A preview window the program has open, if any.</summary>
    Public Shared ReadOnly Property AnyMainWindow As MediaPreviewWindow
        Get
            Return Application.Current?.Windows.OfType(Of MediaPreviewWindow)().FirstOrDefault()
        End Get
    End Property
End Class

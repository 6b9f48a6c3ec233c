Partial Public Class MediaPreviewWindow
    ''' <summary>
    ''' The program's preview window: the one open, else a new one for the first open station, where
    ''' the last one closed (MediaPreviewWindowLastPosition).
    ''' </summary>
    Public Shared ReadOnly Property AnyMainWindow As MediaPreviewWindow
        Get
            Dim window = Application.Current?.Windows.OfType(Of MediaPreviewWindow)().FirstOrDefault()
            If window IsNot Nothing OrElse My.Application Is Nothing Then Return window
            window = New MediaPreviewWindow(My.Application.MyriadDatabase, My.Application.GetFirstActiveStationId(), Nothing, My.Application) With {.Owner = My.Application.MainWindow}
            With My.Application.MediaPreviewWindowLastPosition
                If .Width > 0 Then
                    window.Left = .Left : window.Top = .Top : window.Width = .Width : window.Height = .Height
                    Common6.HelperWpf.EnsureWindowIsOnScreen(window)
                End If
            End With
            Return window
        End Get
    End Property
End Class

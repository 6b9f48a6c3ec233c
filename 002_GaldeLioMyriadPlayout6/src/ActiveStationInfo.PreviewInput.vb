Partial Public Class ActiveStationInfo
    ''' <summary>
    ''' Moves the keyboard input between the preview window and the main window: an open preview
    ''' window that is not active is activated; an active one hands the input back to the main
    ''' window. With no preview window open, the preview window is opened for this station.
    ''' </summary>
    Private Sub TogglePreviewInput()
        Dim preview = My.Application.Windows.OfType(Of MediaPreviewWindow).FirstOrDefault
        If preview Is Nothing Then
            My.Application.PreviewMediaItemHandler(Nothing, New MyriadDatabaseCore6.IViewTileMediaPreviewSource.PreviewMediaItemEventArgs(StationInfo.StationId, 0) With {.ForcePopupWindow = True})
        ElseIf preview.IsActive Then
            My.Application.MainWindow?.Activate()
        Else
            preview.Activate()
        End If
    End Sub
End Class

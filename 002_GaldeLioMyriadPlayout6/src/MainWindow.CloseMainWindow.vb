Partial Class MainWindow
    ''' <summary>
    ''' MainWindow and SecondaryWindow both pass themselves to the same shared routine below.
    ''' </summary>
    Public Sub CloseMainWindow(ownedWindowsOnly As Boolean) Implements Common6.API.IMainWindowBasic.CloseMainWindow
        MainWindowShared.CloseMainWindow(Me, ownedWindowsOnly)
    End Sub
End Class

Partial Class SecondaryWindow
    Public Sub CloseMainWindow(ownedWindowsOnly As Boolean) Implements Common6.API.IMainWindowBasic.CloseMainWindow
        MainWindowShared.CloseMainWindow(Me, ownedWindowsOnly)
    End Sub
End Class

Friend Module MainWindowShared
    ''' <summary>Closes the windows the main window owns and, unless ownedWindowsOnly, the main window itself.</summary>
    Friend Sub CloseMainWindow(window As Window, ownedWindowsOnly As Boolean)
        ' The owned windows are copied to a list first, so closing them during the loop doesn't
        ' change what is being enumerated.
        For Each owned In window.OwnedWindows.Cast(Of Window).ToList
            owned.Close()
        Next
        ' Owned windows are always closed before their owner.
        If Not ownedWindowsOnly Then window.Close()
    End Sub
End Module

' Keeps LoggedOutActiveStations either emptied or refilled with a snapshot of ActiveStations'
' current entries.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports GongSolutions.Wpf.DragDrop

Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged, IDropTarget, IMainWindow

    Private Sub ClearLoggedOutActiveStations()
        Me.LoggedOutActiveStations.Clear()
    End Sub

    Private Sub BuildLoggedOutActiveStations()
        ' Clearing first means a repeated build replaces the contents instead of appending another
        ' copy.
        Me.LoggedOutActiveStations.Clear()
        ' An empty ActiveStations leaves the list empty.
        If Me.ActiveStations.Count > 0 Then Me.LoggedOutActiveStations.AddRange(Me.ActiveStations)
    End Sub

#Region "Main Window Elements"

#End Region
End Class

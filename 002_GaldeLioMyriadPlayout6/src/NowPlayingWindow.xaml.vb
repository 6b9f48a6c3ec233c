' Hosts the now-playing view tile for a single station in a window. The constructor hands the
' embedded control, the application database and the station id to the application's tile setup,
' and closing the window passes the same control to the matching teardown. Escape closes the
' window.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.Common6.UI

Public Class NowPlayingWindow
    Implements INotifyPropertyChanged

    Protected Friend Shadows Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private _StationId As Integer

    Public Sub New(ByVal stationId As Integer)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _StationId = stationId
        ' The station id is stored before setup so the tile is bound to this window's station from
        ' the start.
        My.Application.SetupViewTile(NowPlayingControl, My.Application.MyriadDatabase, _StationId)

    End Sub

    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' Runs after the base call, so the window's native source already exists when it is hooked
        ' for the dark background.
        If TelerikMethods.Current.IsDarkTheme Then BackgroundColourManager.HookWindowForBackground(Me)
    End Sub

    Private Sub NowPlayingWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        HelperWpf.RemoveWindowControlBoxes(Me)
        ' WPF formats bound values as en-US by default, so the window's language is set to the
        ' current thread culture.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    Private Sub NowPlayingWindow_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        My.Application.TeardownViewTile(NowPlayingControl)
    End Sub

    Private Sub NowPlayingWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.PreviewKeyDown
        Select Case e.Key
            Case Key.Escape
                ' Marked handled so that controls inside the window do not also act on the key.
                e.Handled = True
                Close()
        End Select
    End Sub
End Class

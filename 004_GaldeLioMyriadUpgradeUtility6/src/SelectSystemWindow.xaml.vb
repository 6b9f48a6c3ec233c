' Presents a modal choice of the system whose data will be upgraded from, with one button per
' system. Each click handler writes its choice into My.Application.SelectedSourceSystem and sets
' DialogResult to True, so the caller reads that shared setting after ShowDialog returns True.
' Window setup runs in two stages: the dark-theme background hook once the native window exists,
' then the binding language once the window has loaded.
Imports GaldeLio.Common6.Metrics
Imports System.ComponentModel
Imports GaldeLio.Common6.UI

Public Class SelectSystemWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for the given name so bound views refresh; the name must match the
    ''' property exactly or bindings will not update.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Created with this window and held in a read-only field for the window's whole lifetime.
    ''' </summary>
    Private ReadOnly _WindowWatcher As New WindowWatcher(Me)


    ''' #Region " Event Delegates and Handlers "

    Protected Overrides Sub OnSourceInitialized(ByVal e As System.EventArgs)
        ' The base call runs first so the native window handle exists before the background hook.
        ' The hook is applied only under a dark Telerik theme, and light themes keep the default
        ' background.
        MyBase.OnSourceInitialized(e)
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    Private Sub Me_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' WPF formats bound numbers and dates as en-US unless Language is set, so this copies the
        ' current thread culture; for example "de-DE" gives comma decimal separators.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub


    Private Sub Myriad4Button_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Myriad4Button.Click
        My.Application.SelectedSourceSystem = SourceSystemEnum.Myriad4
        ' Setting DialogResult closes the modal window and makes ShowDialog return True. Every
        ' handler below repeats these two steps with its own enum value.
        DialogResult = True
    End Sub

    Private Sub PlayoutONEButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PlayoutONEButton.Click
        My.Application.SelectedSourceSystem = SourceSystemEnum.PlayoutONE
        DialogResult = True
    End Sub

    Private Sub FortyTwoNetButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles FortyTwoNetButton.Click
        My.Application.SelectedSourceSystem = SourceSystemEnum.FortyTwoNet
        DialogResult = True
    End Sub

    Private Sub DaletSQLAnywhereButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DaletSQLAnywhereButton.Click
        My.Application.SelectedSourceSystem = SourceSystemEnum.Dalet
        DialogResult = True
    End Sub


    Private Sub PlayItLiveButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PlayItLiveButton.Click
        My.Application.SelectedSourceSystem = SourceSystemEnum.PlayItLive
        DialogResult = True
    End Sub


    Private Sub EncoDADButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles EncoDADButton.Click
        My.Application.SelectedSourceSystem = SourceSystemEnum.EncoDAD
        DialogResult = True
    End Sub

    Private Sub mAirListButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mAirListButton.Click
        My.Application.SelectedSourceSystem = SourceSystemEnum.mAirList
        DialogResult = True
    End Sub

    Private Sub RCSSelectorButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RCSSelectorButton.Click
        My.Application.SelectedSourceSystem = SourceSystemEnum.RCSSelector
        DialogResult = True
    End Sub


    ''' #End Region

End Class

Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>How a WebBrowserWindow looks and what its page may do.</summary>
    Public Class WebBrowserWindowParams
        ''' <summary>
        ''' Passed into the browser's creation properties in the constructor, so it only has an
        ''' effect if it is set before the window is built.
        ''' </summary>
        Public Property IsInPrivateModeEnabled As Boolean
        ''' <summary>
        ''' Becomes the browser's user data folder, which holds the browser's profile files for this
        ''' window.
        ''' </summary>
        Public Property BrowserTempFolder As String
        Public Property WindowSize As Size = New Size(800, 600)
        Public Property CanResize As Boolean = True
        ''' <summary>
        ''' When set, the window is centred over this element once it has loaded. Nothing keeps
        ''' WPF's own placement.
        ''' </summary>
        Public Property CentreOverElement As FrameworkElement
        ''' <summary>
        ''' Applied to the browser's settings only after its core has started, in
        ''' Browser_InitializationCompleted.
        ''' </summary>
        Public Property AllowScripts As Boolean = True
        ''' <summary>
        ''' When False, every new-window request is marked as handled, so links and scripts that try
        ''' to open a window open nothing.
        ''' </summary>
        Public Property AllowPopups As Boolean = True
        ''' <summary>
        ''' OK is the default button and sets DialogResult to True. Cancel is the cancel button, so
        ''' Esc or a click gives False when the window is shown with ShowDialog.
        ''' </summary>
        Public Property ShowOkCancelButtons As Boolean
        Public Property ShowHeader As Boolean
        Public Property HeaderText As String
        Public Property WindowText As String
    End Class

    ''' <summary>A window showing a web page in an Edge (WebView2) browser, telling its owner of each navigation.</summary>
    Public Class WebBrowserWindow
        Inherits Window

        Public Event OnCoreWebView2InitializationCompleted(sender As WebBrowserWindow)
        Public Event OnCoreWebView2InitializationFailed(sender As WebBrowserWindow, ex As Exception)
        ''' <summary>
        ''' Handlers set cancelRequest to True to stop the navigation. All handlers share the one
        ''' ByRef variable, so the value left after the last handler runs is what gets used.
        ''' </summary>
        Public Event OnNavigating(newUri As Uri, ByRef cancelRequest As Boolean)
        ''' <summary>
        ''' Raised on every completed navigation, including failed ones, with the browser's Source
        ''' at that moment.
        ''' </summary>
        Public Event OnNavigated(newUri As Uri)

        Private ReadOnly _Params As WebBrowserWindowParams
        ''' <summary>
        ''' Created together with the window. Its creation properties must be set before its core is
        ''' started, which is why the constructor sets them and the core is only started on Loaded.
        ''' </summary>
        Private ReadOnly _Browser As New WebView2

        Public Sub New(params As WebBrowserWindowParams)
            _Params = params
            Title = params.WindowText
            Width = params.WindowSize.Width
            Height = params.WindowSize.Height
            ResizeMode = If(params.CanResize, ResizeMode.CanResize, ResizeMode.NoResize)
            _Browser.CreationProperties = New CoreWebView2CreationProperties With {.UserDataFolder = params.BrowserTempFolder, .IsInPrivateModeEnabled = params.IsInPrivateModeEnabled}
            Dim panel As New DockPanel
            If params.ShowHeader Then
                Dim header As New TextBlock With {.Text = params.HeaderText, .Margin = New Thickness(8)}
                DockPanel.SetDock(header, Dock.Top)
                panel.Children.Add(header)
            End If
            If params.ShowOkCancelButtons Then
                Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
                Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(4)}
                AddHandler ok.Click, Sub() DialogResult = True
                buttons.Children.Add(ok)
                buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75, .Margin = New Thickness(4)})
                DockPanel.SetDock(buttons, Dock.Bottom)
                panel.Children.Add(buttons)
            End If
            ' Added last so that it fills the space the DockPanel leaves between the header at the
            ' top and the buttons at the bottom.
            panel.Children.Add(_Browser)
            Content = panel
            AddHandler _Browser.CoreWebView2InitializationCompleted, AddressOf Browser_InitializationCompleted
            AddHandler _Browser.NavigationStarting, AddressOf Browser_NavigationStarting
            AddHandler _Browser.NavigationCompleted, Sub(s, e) RaiseEvent OnNavigated(_Browser.Source)
            ' Starting the core waits until the window has loaded. The returned task is discarded
            ' because success or failure arrives through the CoreWebView2InitializationCompleted
            ' handler.
            AddHandler Loaded, Sub()
                                   If params.CentreOverElement IsNot Nothing Then Common6.HelperWpf.CenterOverElement(Me, params.CentreOverElement)
                                   Dim unused = _Browser.EnsureCoreWebView2Async()
                               End Sub
        End Sub

        ''' <summary>
        ''' On failure the owner is told and the method returns before touching CoreWebView2, which
        ''' has no core to work with. On success the script and popup rules are applied before the
        ''' owner hears the browser is ready.
        ''' </summary>
        Private Sub Browser_InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs)
            If Not e.IsSuccess Then
                RaiseEvent OnCoreWebView2InitializationFailed(Me, e.InitializationException)
                Return
            End If
            _Browser.CoreWebView2.Settings.IsScriptEnabled = _Params.AllowScripts
            If Not _Params.AllowPopups Then AddHandler _Browser.CoreWebView2.NewWindowRequested, Sub(s, args) args.Handled = True
            RaiseEvent OnCoreWebView2InitializationCompleted(Me)
        End Sub

        Private Sub Browser_NavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
            ' Starts False, so the navigation goes ahead unless a handler changes it.
            Dim cancel As Boolean
            RaiseEvent OnNavigating(New Uri(e.Uri), cancel)
            e.Cancel = cancel
        End Sub

        ''' <summary>The usual handler: nothing more is needed once the browser is ready.</summary>
        Public Shared Sub _OnCoreWebView2InitializationCompleted(sender As WebBrowserWindow)
        End Sub

        ''' <summary>The usual handler: the browser (Edge WebView2 runtime) could not start, so the user is told and the window closes.</summary>
        Public Shared Sub _OnCoreWebView2InitializationFailed(sender As WebBrowserWindow, ex As Exception)
            ReportError(sender, "Starting the web browser (Microsoft Edge WebView2 runtime)", ex)
            ' Closed after the report so the user is not left with a window whose browser never
            ' started.
            sender.Close()
        End Sub
    End Class
End Namespace

' Hosts a Monaco script editor inside a WebView2 control added to a WPF Grid, and keeps its text
' in step with the command text of the view model's media item. EnsureMonacoEditorAsync creates
' the control and starts its core initialization. The initialization event then applies browser
' settings, maps the local Monaco folder and navigates to generated HTML. Navigation completion
' marks the editor as loaded, pushes the current command text into it and exposes this object to
' page script, which reports edits back through OnMonacoEditorTextChanged. Callers share one
' pending task that waits on a reset event, released by navigation completion or by a load
' failure.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Core
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
Imports WebView2.DevTools.Dom

''' <summary>
''' COM visibility with a dual class interface lets this object be passed to AddHostObjectToScript,
''' so page script can call its public members.
''' </summary>
<ComVisibleAttribute(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class MediaCommandEditor
    Implements IDisposable
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event EditorTextChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' A script template built from localized resource text: a SCRIPT_VERSION = 6 declaration and
    ''' an empty main function, wrapped in single quotes.
    ''' </summary>
    Private Shared ReadOnly SCRIPT_V2_DEFAULT_TEXT As String = $"'/* {GaldeLio.MyriadMediaEngineCore6.My.Resources.MediaResources.ThisConstantSpecifiesScriptVersionText} */\nconst SCRIPT_VERSION = 6\n\n/* {GaldeLio.MyriadMediaEngineCore6.My.Resources.MediaResources.MainFunctionIsRequiredText}*/\n/* {GaldeLio.MyriadMediaEngineCore6.My.Resources.MediaResources.CommandPurposeColonText} */\n\nfunction main()\n{{\n\tvar computerName = System.GetComputerName();\n}}'"

    Private _parentElement As Grid
    Private WithEvents _WebView2Control As Microsoft.Web.WebView2.Wpf.WebView2

    ''' <summary>
    ''' Reset when a load starts and set on navigation completion or failure; the shared task blocks
    ''' on it, so every awaiting caller resumes at the same moment.
    ''' </summary>
    Private _event As New ManualResetEventSlim(False)
    ''' <summary>
    ''' Nothing means no load is in progress; failure clears it so the next EnsureMonacoEditorAsync
    ''' call starts a fresh attempt.
    ''' </summary>
    Private _ensureWebView2Task As Task
    ''' <summary>
    ''' Guards the check-and-create of the shared task so that concurrent callers start at most one
    ''' load.
    ''' </summary>
    Private _lock As New Object()

    Private WithEvents _viewModel As GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit.SmoothEditViewModel
    Private WithEvents _mediaItem As GaldeLio.MyriadMediaEngineCore6.MediaItem

    ''' <summary>
    ''' Set only after navigation completes; the text getters and setters skip all script calls
    ''' while it is False.
    ''' </summary>
    Private _didWebView2Load As Boolean
    Private _monacoLibPath As String

    Public Property ShowWebView2Errors As Boolean = False

    Private _WebView2ControlDevTools As WebView2DevToolsContext
    Public ReadOnly Property WebView2ControlDevTools As WebView2DevToolsContext
        Get
            Return Me._WebView2ControlDevTools
        End Get
    End Property

    Public Sub New(ByVal parentElement As Grid, ByVal myriadDatabase As MyriadDatabase, ByVal viewModel As SmoothEditViewModel)
        Me.MyriadDatabase = myriadDatabase
        Me._viewModel = viewModel
        Me._parentElement = parentElement
        ' The "Scripting\Monaco" folder beside the executing assembly; it is served to the page
        ' under the virtual host BrMonacoPath.
        Me._monacoLibPath = IO.Path.Combine(IO.Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location), "Scripting", "Monaco")
    End Sub

    Private _MyriadDatabase As MyriadDatabase
    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return Me._MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            ' When no database is stored yet, any value, Nothing included, is assigned and
            ' announced; otherwise only a value that is not Equal to the stored one triggers the
            ' notification.
            If Me._MyriadDatabase Is Nothing OrElse Not Me._MyriadDatabase.Equals(value) Then
                Me._MyriadDatabase = value
                Me.NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    Private _IsEditorLoading As Boolean
    Public Property IsEditorLoading As Boolean
        Get
            Return Me._IsEditorLoading
        End Get
        Set(value As Boolean)
            If Not Me._IsEditorLoading.Equals(value) Then
                Me._IsEditorLoading = value
                Me.NotifyPropertyChanged("IsEditorLoading")
            End If
        End Set
    End Property

    Private _WebView2DidLoad As Boolean
    Public Property WebView2DidLoad As Boolean
        Get
            Return Me._WebView2DidLoad
        End Get
        Set(value As Boolean)
            If Not Me._WebView2DidLoad.Equals(value) Then
                Me._WebView2DidLoad = value
                Me.NotifyPropertyChanged("WebView2DidLoad")
            End If
        End Set
    End Property

    Private Function GetMonacoHtmlSource() As String
        Dim html As String = Nothing
        ' The page comes from an embedded resource named after this class's namespace plus
        ' ".MonacoEditor.html"; if it is absent, the page starts out empty.
        Using stream As IO.Stream = [Assembly].GetExecutingAssembly().GetManifestResourceStream($"{GetType(MediaCommandEditor).Namespace}.MonacoEditor.html")
            If stream IsNot Nothing Then
                Using streamReader As New IO.StreamReader(stream)
                    html = streamReader.ReadToEnd()
                End Using
            End If
        End Using

        Dim monacoTypes As String = Nothing
        ' Optional type declarations read from commands_types.txt in the database's data folder;
        ' read errors are ignored and the placeholder is left as it is.
        Dim monacoTypesFilePath As String = IO.Path.Combine(Me._MyriadDatabase.FileLocations.Data, "commands_types.txt")
        If IO.File.Exists(monacoTypesFilePath) Then
            Try
                monacoTypes = IO.File.ReadAllText(monacoTypesFilePath)
            Catch ex As Exception

            End Try
        End If

        html = If(html, "")

        If Not String.IsNullOrWhiteSpace(monacoTypes) Then
            html = html.Replace("BR_MYRIAD_TYPES", monacoTypes)
        End If

        ' The placeholder is replaced with a quoted script literal, for example 'vs-dark' when the
        ' Telerik theme is dark.
        html = html.Replace("BR_MYRIAD_THEME", If(TelerikMethods.Current.IsDarkTheme, "'vs-dark'", "'vs-light'"))

        Return html
    End Function

    <ComVisible(True)>
    Public Sub OnMonacoEditorTextChanged(ByVal text As String)
        ' Page edits reaching this method before navigation completes are dropped, so the media
        ' item is not overwritten during startup.
        If Me._didWebView2Load Then
            Me._viewModel.MediaItem.CommandText = text
        End If
    End Sub

    Private Sub OnWebView2LoadFailed(ByVal ex As Exception)
        ' Reporting runs on the UI dispatcher; the dialog appears only when ShowWebView2Errors is
        ' set, but the exception is always logged.
        Common6.DispatchService.Invoke(
            Sub()
                If Me.ShowWebView2Errors Then
                    ___BRDebug.ReportError(My.Resources.PlayoutStringResources.LoadingTheModernCommandEditorErrorText, ex, True)
                End If
                ___BRDebug.AppendException2(ex)
            End Sub)
        Me._didWebView2Load = False
        Me.IsEditorLoading = False
        Me.WebView2DidLoad = False
        ' Clearing the task before setting the event lets a later call retry, while callers
        ' already waiting are released with the editor still unloaded.
        Me._ensureWebView2Task = Nothing
        Me._event.Set()
    End Sub

    Private Sub _WebView2Control_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles _WebView2Control.IsVisibleChanged
        Dim visible As Boolean = CType(e.NewValue, Boolean)
    End Sub

    Public Sub ValidateCommandJavascript()

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim tempWebView2ControlDevTools As WebView2DevToolsContext = Me._WebView2ControlDevTools
                If tempWebView2ControlDevTools IsNot Nothing Then
                    ' The dev tools context is disposed synchronously, before the control it talks
                    ' to is disposed.
                    tempWebView2ControlDevTools.DisposeAsync.AsTask().[Await]()
                End If
                Me._WebView2Control?.Dispose()
                Me._parentElement.Children.Remove(Me._WebView2Control)
                Me._event.Dispose()
            End If
        End If
        ' Marked disposed even when disposing is False, so a later Dispose(True) releases nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Async Function EnsureMonacoEditorAsync() As Task
        If Me._didWebView2Load Then
            Return
        End If

        Dim loadWebView As Boolean
        SyncLock Me._lock
            ' Only the first caller creates the task and performs the load; the others just await
            ' the same task.
            If Me._ensureWebView2Task Is Nothing Then
                loadWebView = True
                Me._event.Reset()
                Me._ensureWebView2Task = Task.Run(AddressOf Me._event.Wait)
            End If
        End SyncLock

        If loadWebView Then
            Me.IsEditorLoading = True

            ' Removes and disposes any control left over from an earlier failed attempt.
            If Me._WebView2Control IsNot Nothing Then
                Me._parentElement.Children.Remove(Me._WebView2Control)
            End If
            Me._WebView2Control?.Dispose()

            Try
                ' Failure to construct the control goes through the same failure path, which
                ' releases waiters and clears the task.
                Me._WebView2Control = New Microsoft.Web.WebView2.Wpf.WebView2()
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                Me.OnWebView2LoadFailed(ex)
                Return
            End Try

            ' The background uses the Office2019 palette colour, so the empty control matches the
            ' UI until the page renders.
            Me._WebView2Control.DefaultBackgroundColor = Drawing.Color.FromArgb(HelperWpf.ToArgb(Telerik.Windows.Controls.Office2019Palette.Palette.MainBackgroundColor))
            Me._parentElement.Children.Add(Me._WebView2Control)

            Try
                ' Browser data lives in a fixed folder under the temp path, and private mode is
                ' enabled for the session.
                Dim userDataFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "BRMediaEditor6")
                ' CreationProperties must be assigned between BeginInit and EndInit so they are in
                ' place before the core is created.
                Me._WebView2Control.BeginInit()

                Me._WebView2Control.CreationProperties = New Microsoft.Web.WebView2.Wpf.CoreWebView2CreationProperties() With {
                    .IsInPrivateModeEnabled = True,
                    .UserDataFolder = userDataFolder
                }

                Me._WebView2Control.EndInit()

                ' Not awaited here; the result comes back through
                ' CoreWebView2InitializationCompleted, which either continues the load or reports
                ' the failure.
                Me._WebView2Control.EnsureCoreWebView2Async()
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                Me.OnWebView2LoadFailed(ex)
                Return
            End Try
        End If

        ' Nothing here means a synchronous failure already cleared the task, so there is nothing
        ' to wait for.
        If Me._ensureWebView2Task Is Nothing Then
            Return
        End If

        Await Me._ensureWebView2Task
    End Function

    Public Async Function GetMonacoEditorTextAsync() As Task(Of String)
        Await Me.EnsureMonacoEditorAsync()

        Dim text As String = Nothing
        If Me._didWebView2Load Then
            ' Calls the page's getEditorValue function; if the load failed, Nothing is returned
            ' instead.
            Dim result As JsonElement = Await Me._WebView2ControlDevTools.EvaluateFunctionAsync("getEditorValue")
            text = result.GetString()
        End If

        Return text
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await the insertion or observe its errors.
    ''' </summary>
    Public Async Sub InsertText(ByVal text As String)
        Await Me.EnsureMonacoEditorAsync()
        If Me._didWebView2Load Then
            Me._WebView2ControlDevTools.EvaluateFunctionAsync("insertText", text).[Await]()
        End If
    End Sub

    Public Async Function SetMonacoEditorTextAsync(ByVal text As String) As Task
        Await Me.EnsureMonacoEditorAsync()

        ' Line endings are normalized to LF and one trailing LF is dropped, then every line that
        ' reads "const SCRIPT_VERSION = 6" (ignoring case and spaces) is removed. For example,
        ' "a\r\nconst SCRIPT_VERSION = 6\r\nb\r\n" becomes "a\nb\n", because each kept line gets
        ' an LF. Blank text passes through unchanged.
        If Not String.IsNullOrWhiteSpace(text) Then
            Dim normalized As String = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            If normalized.EndsWith(vbLf, StringComparison.Ordinal) Then
                normalized = normalized.Substring(0, normalized.Length - 1)
            End If
            Dim lines As String() = normalized.Split(vbLf)
            text = ""
            For Each line As String In lines
                If line.Trim.ToLower.Replace(" ", "").Equals("constscript_version=6") Then
                    Continue For
                End If
                text &= line & vbLf
            Next
        End If

        If Me._didWebView2Load Then
            ' Nothing is sent as an empty string, so the editor is cleared rather than left with
            ' old text.
            Me._WebView2ControlDevTools.EvaluateFunctionAsync("setEditorValue", If(text, "")).[Await]()
        End If
    End Function

    Private Async Function OnWebView2LoadedAsync() As Task
        Me.WebView2DidLoad = True

        With Me._WebView2Control.CoreWebView2.Settings
            .AreDefaultContextMenusEnabled = False
            .AreDefaultScriptDialogsEnabled = False
            .AreBrowserAcceleratorKeysEnabled = False
            .AreDevToolsEnabled = False
            .IsZoomControlEnabled = False
            ' Host objects must be allowed, or the later AddHostObjectToScript call would give the
            ' page no way to report edits.
            .AreHostObjectsAllowed = True
            .IsPasswordAutosaveEnabled = False
            .IsScriptEnabled = True
        End With

        Dim webView2DevToolsContext As WebView2DevToolsContext = Await Me._WebView2Control.CoreWebView2.CreateDevToolsContextAsync()
        Me._WebView2ControlDevTools = webView2DevToolsContext
        Me._WebView2Control.CoreWebView2.SetVirtualHostNameToFolderMapping("BrMonacoPath", Me._monacoLibPath, CoreWebView2HostResourceAccessKind.Allow)
        ' Navigation is started last; completion arrives in the NavigationCompleted handler, which
        ' finishes the load.
        Me._WebView2Control.NavigateToString(Me.GetMonacoHtmlSource())
    End Function

    Private Async Sub WebView2Control_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles _WebView2Control.CoreWebView2InitializationCompleted
        If e.InitializationException IsNot Nothing Then
            Me.OnWebView2LoadFailed(e.InitializationException)
            Return
        End If

        Await Me.OnWebView2LoadedAsync()
    End Sub

    Private Async Sub _WebView2Control_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles _WebView2Control.NavigationCompleted
        ' Releasing the event first lets awaiting callers continue. The loaded flag is set before
        ' the text push, so the EnsureMonacoEditorAsync call inside it returns at once.
        Me._event.Set()

        Me._didWebView2Load = True

        Me.IsEditorLoading = False

        Await Me.SetMonacoEditorTextAsync(Me._viewModel.MediaItem.CommandText)

        ' The object is exposed only after the initial text is set.
        Me._WebView2Control.CoreWebView2.AddHostObjectToScript("MediaCommandEditor", Me)
    End Sub

    Public Async Sub SuspendMonacoEditor()
        If Me._didWebView2Load Then
            Try
                ' Suspension failures are ignored; the editor stays loaded either way.
                Await Me._WebView2Control.CoreWebView2.TrySuspendAsync
            Catch
                'Don't care
            End Try

            Dim isSuspended = Me._WebView2Control.CoreWebView2.IsSuspended
        End If
    End Sub

    Public Async Sub ResumeMonacoEditor()
        ' This only starts a load when the editor is not loaded yet; an editor that is already
        ' loaded is left as it is.
        If Me._didWebView2Load Then
            Return
        End If

        Await Me.EnsureMonacoEditorAsync()
    End Sub

    ''' <summary>
    ''' Replacing the media item pushes its command text into the editor, using the same
    ''' script-version filtering as the initial load.
    ''' </summary>
    Private Async Sub _viewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _viewModel.PropertyChanged
        If e.PropertyName = "MediaItem" Then
            Await Me.SetMonacoEditorTextAsync(Me._viewModel?.MediaItem.CommandText)
        End If
    End Sub
End Class

Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.SmoothStream6.AudioRecorderBase

''' <summary>What the program's windows, tiles and devices ask of the running program: recordings, titles, keys and the media view.</summary>
Partial Public Class DesktopAppShared
    ''' <summary>Whether the keys of the stations' logs are on: while at least one station is open and a user is logged in.</summary>
    Public Shared ReadOnly Property QaeKeyBindingsEnabled As Boolean

    Public Class RecordMediaItemParams
        Public Property ActionSource As MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum
        Public Property ForceStartMode As RecordFileParams.StartModeEnum
    End Class

    ''' <summary>Records into the media item with this id (a new item, titled Recording, for a free id): the engine's first free recorder takes it. False when none can.</summary>
    Public Shared Async Function RecordMediaItemAsync(mediaId As Integer, params As RecordMediaItemParams) As Task(Of Boolean)
        Dim app = My.Application
        If app?.MyriadDatabase Is Nothing OrElse app.MediaEngine Is Nothing Then Return False
        Dim item = If(Await Task.Run(Function() app.MyriadDatabase.Media.ReadItem(mediaId, True)), New MediaItem With {.MediaId = mediaId, .Title = "Recording"})
        Dim recorder = app.MediaEngine.MediaRecorders.Devices.Values.OfType(Of MediaRecorderAudio).FirstOrDefault(Function(r) r.Status = MediaRecorderAudio.StatusEnum.Idle)
        If recorder Is Nothing OrElse Not recorder.RequestRecordItem(New MediaRecorderAudio.RequestRecordItemParams, params.ActionSource) Then Return False
        recorder.MediaItem = item
        Return True
    End Function

    Public Shared Async Sub RecordItemEventHandler(sender As IViewTileEditable, e As IViewTileEditable.EditItemEventArgs)
        Dim mediaIdArgs = TryCast(e, IViewTileEditable.EditMediaIdEventArgs)
        If mediaIdArgs Is Nothing Then Return
        Await RecordMediaItemAsync(mediaIdArgs.MediaId, New RecordMediaItemParams With {.ActionSource = MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.RecorderUI})
    End Sub

    ''' <summary>The window's title: the program, then the database and the user logged in, when there are.</summary>
    Public Shared Function UpdateWindowTitleAsync(window As Window) As Task
        Dim parts = {___BRGeneral.GetApplicationTitle(), My.Application.MyriadDatabase?.DatabaseDescription?.Description, My.Application.CurrentUser?.Name}
        Dim title = String.Join(" - ", parts.Where(Function(p) Not String.IsNullOrEmpty(p)))
        Return window.Dispatcher.InvokeAsync(Sub() window.Title = title).Task
    End Function

    ''' <summary>F1 (the Help command) opens the keyboard shortcuts' page.</summary>
    Public Shared Sub AddKeyBindings(window As Window)
        RemoveKeyBindings(window)
        window.CommandBindings.Add(New CommandBinding(ApplicationCommands.Help, AddressOf HelpExecuted))
    End Sub

    Public Shared Sub RemoveKeyBindings(window As Window)
        For Each binding In window.CommandBindings.OfType(Of CommandBinding).Where(Function(b) b.Command Is ApplicationCommands.Help).ToList
            window.CommandBindings.Remove(binding)
        Next
    End Sub

    Private Shared Sub HelpExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Dim page = IO.Path.Combine(My.Application.Info.DirectoryPath, "Docs", "Myriad Playout v6 Keyboard Shortcuts.html")
        If IO.File.Exists(page) Then Process.Start(page)
    End Sub

    Public Shared Sub EnableQaeKeyBindings()
        _QaeKeyBindingsEnabled = True
    End Sub

    Public Shared Sub DisableQaeKeyBindings()
        _QaeKeyBindingsEnabled = False
    End Sub

    ''' <summary>Keys pressed in any other window of the program run the main window's commands (help and the rest).</summary>
    Public Shared Sub InitialiseApplicationWideKeyHandler()
        EventManager.RegisterClassHandler(GetType(Window), UIElement.KeyDownEvent, New KeyEventHandler(AddressOf ApplicationWindowKeyDown))
    End Sub

    Private Shared Sub ApplicationWindowKeyDown(sender As Object, e As KeyEventArgs)
        Dim mainWindow = System.Windows.Application.Current?.MainWindow
        If e.Handled OrElse mainWindow Is Nothing OrElse sender Is mainWindow Then Return
        For Each binding In mainWindow.CommandBindings.OfType(Of CommandBinding)
            Dim command = TryCast(binding.Command, RoutedCommand)
            If command IsNot Nothing AndAlso command.InputGestures.OfType(Of InputGesture).Any(Function(g) g.Matches(mainWindow, e)) AndAlso command.CanExecute(Nothing, mainWindow) Then
                command.Execute(Nothing, mainWindow)
                e.Handled = True
                Return
            End If
        Next
    End Sub

    ''' <summary>The media view the X-keys and MIDI media-view keys act on: the active one, else the first open.</summary>
    Public Shared Function GetMediaViewItemAsync() As Task(Of IJogable)
        Dim app = System.Windows.Application.Current
        If app Is Nothing Then Return Task.FromResult(Of IJogable)(Nothing)
        Return app.Dispatcher.InvokeAsync(Function()
                                              Dim views = app.Windows.OfType(Of Window).OfType(Of IJogable).ToList
                                              Return If(views.FirstOrDefault(Function(v) DirectCast(v, Window).IsActive), views.FirstOrDefault)
                                          End Function).Task
    End Function

    ''' <summary>The media editors still open are closed without saving, as the program ends.</summary>
    Public Shared Sub TerminateSmoothEditors()
        For Each editor In System.Windows.Application.Current.Windows.OfType(Of SmoothEditWindow).ToList
            editor.CloseMeAsync(False)
        Next
    End Sub

    ''' <summary>A tile asks for a media item's information: it opens in a window of its own, over the tile.</summary>
    Public Shared Async Sub DisplayItemInfoEventHandler(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs)
        Dim item = TryCast(e.Item, MediaItem)
        If item IsNot Nothing Then Await ShowMediaItemInformationAsync(Window.GetWindow(TryCast(sender, DependencyObject)), e.StationId, item)
    End Sub

    ''' <summary>Opens the media item's information window over owner (else the main window).</summary>
    Public Shared Async Function ShowMediaItemInformationAsync(owner As Window, stationId As Integer, item As MediaItem) As Task
        Dim app = My.Application
        If app?.MyriadDatabase Is Nothing Then Return
        Dim station As ActiveStationInfo = Nothing
        app.ActiveStations.TryGetValue(stationId, station)
        Dim infoWindow As New MediaItemInformationWindow(app.MyriadDatabase, stationId, app.MediaEngine, station?.Qae, app.DirectoryDatabase, Nothing, app) With {.Owner = If(owner, app.MainWindow)}
        Await infoWindow.DisplayItemAsync(item)
        infoWindow.Show()
    End Function

    ''' <summary>A tile asks for a media item to be edited: it opens in the media editor, over the tile.</summary>
    Public Shared Async Sub EditItemEventHandler(sender As IViewTileEditable, e As IViewTileEditable.EditItemEventArgs)
        Dim app = My.Application
        Dim mediaIdArgs = TryCast(e, IViewTileEditable.EditMediaIdEventArgs)
        If mediaIdArgs Is Nothing OrElse app?.MyriadDatabase Is Nothing Then Return
        Dim item = Await Task.Run(Function() app.MyriadDatabase.Media.ReadItem(mediaIdArgs.MediaId, False))
        If item Is Nothing Then Return
        Dim editor As New SmoothEditWindow With {.Title = item.ItemTitle, .Owner = If(Window.GetWindow(TryCast(sender, DependencyObject)), app.MainWindow)}
        With editor.ViewModel
            .MediaItem = item
            .StationId = Math.Max(If(TryCast(sender, IViewTileStation)?.StationId, app.GetFirstActiveStationId), 0)
            .CurrentUser = app.CurrentUser
            Await .LoadInformationAsync(app.MyriadDatabase, app.DirectoryDatabase, app.CurrentUser)
        End With
        Dim commandEditor As New MediaCommandEditor(editor.CommandEditorGrid, app.MyriadDatabase, editor.ViewModel)
        AddHandler editor.Closed, Sub() commandEditor.Dispose()
        editor.Show()
        Await commandEditor.EnsureMonacoEditorAsync()
    End Sub

    Public Shared Async Sub ImportFilesEventHandlerAsync(sender As IViewTileEditable, e As IViewTileEditable.ImportFilesEventArgs)
        Await ImportFilesAsync(e, False)
    End Sub

    ''' <summary>Opens the media import wizard for the first open station (overwriteExisting: the files update the items their names hold).</summary>
    Public Shared Async Function ImportFilesAsync(e As IViewTileEditable.ImportFilesEventArgs, overwriteExisting As Boolean) As Task(Of Boolean)
        Dim app = My.Application
        If app?.MyriadDatabase Is Nothing Then Return False
        Dim importer As New MyriadDatabaseCore6.MediaImportWizard.MediaImporter(app.MyriadDatabase, app.SharedSettings.ProfileName, app.MyriadDatabase.Stations(Math.Max(app.GetFirstActiveStationId, 0)), app.CurrentUser, overwriteExisting)
        Await importer.InitialiseAsync
        Dim wizardWindow As New MyriadDatabaseCore6.UI.MediaImportWizard.MediaImportWizardWindow(importer, Nothing, app.MediaEngine, overwriteExisting) With {.Owner = app.MainWindow}
        wizardWindow.Show()
        Return True
    End Function
End Class

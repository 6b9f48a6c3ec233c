' Shows one media item in a preview window and lets hardware controllers drive its playback and
' markers. The constructor wires the hosted MediaPreviewControl to the database through the app
' callback, optionally starts loading a media id, and then attaches the shared HardwareManager.
' The IJogable methods translate jog, shuttle, play and stop input into seeks and transport
' commands. A single semaphore keeps jog and shuttle seeks from overlapping. Hardware line events
' are marshalled to the UI thread and change the item's intro, extro and hook markers, and closing
' stops the tile, detaches the hardware manager and records the window bounds.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.UI

Partial Public Class MediaPreviewWindow
    Implements INotifyPropertyChanged
    Implements IJogable

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given name; the HardwareManager setter uses it.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        ' The background hook is attached only under the dark theme, and it runs before the base
        ' call.
        If TelerikMethods.Current.IsDarkTheme Then
            Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
        End If
        MyBase.OnSourceInitialized(e)
    End Sub

    ''' <summary>
    ''' The view tile must be set up with the database and station before any media is opened on the
    ''' control.
    ''' </summary>
    Public Sub New(ByVal database As MyriadDatabase, ByVal stationId As Integer, ByVal mediaId As Integer?, ByVal appCallback As IAppCallback)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'here we should be telling all our children to setup their view tiles
        Dim temp = Me.MediaPreviewControl

        'set the parent tile
        appCallback.SetupViewTile(Me.MediaPreviewControl, database, stationId)

        If (mediaId.HasValue) Then
            ' Not awaited, so the constructor returns while the media is still loading.
            Me.MediaPreviewControl.OpenMediaAsync(mediaId.Value)
        End If

        ' Assigned last, so hardware line events start arriving only once the control is set up;
        ' assigning through the property also attaches the WithEvents handlers.
        Me.HardwareManager = My.Application.HardwareManager

    End Sub
    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets the window language from the current thread culture, so WPF bindings format dates
        ' and numbers with that culture.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        HelperWpf.DisableMaximizeButton(Me)
    End Sub

    Private Sub Me_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        'here we should be telling all our children to teardown their view tiles

        Dim temp = Me.MediaPreviewControl

        ' Playback is stopped before the tile is released through the app callback.
        Me.MediaPreviewControl.StopTile(True)
        'release the parent tile
        Me.MediaPreviewControl.AppCallback?.TeardownViewTile(Me.MediaPreviewControl)
        ' Clearing the WithEvents field detaches the hardware handlers, so a closed window no
        ' longer reacts to control lines.
        Me.HardwareManager = Nothing
        My.Application.MediaPreviewWindowLastPosition = New Rect(Me.Left, Me.Top, Me.Width, Me.Height)
    End Sub

    ''' <summary>
    ''' Only the part before the first Await runs before Closing returns, so clearing the details
    ''' can finish after the window has started closing.
    ''' </summary>
    Private Async Sub MediaPreviewWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Me.MediaPreviewControl.MediaItem IsNot Nothing Then
            Await Me.MediaPreviewControl.ClearDetailsAsync(True)
        End If

        Try
            ' Returns focus to the owner window; any exception from this is swallowed.
            Me.Owner?.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Public Async Function DisplayItemAsync(item As MediaItem) As Task
        Await Me.MediaPreviewControl.OpenMediaAsync(item)
    End Function


    ''' <summary>
    ''' Shared by DoJog and DoShuttleChanged. Wait(0) never blocks, so jog or shuttle input that
    ''' arrives while a seek is already running is dropped rather than queued.
    ''' </summary>
    Private ReadOnly _DoingJogShuffleSemaphore As New SemaphoreSlim(1)
    Public Async Sub DoJog(jog As IJogable.JogDirection) Implements IJogable.DoJog
        'quite possibly need some throttling here or else this can go nuts if lots of MIDI events?

        If Me._DoingJogShuffleSemaphore.Wait(0) Then
            Try
                ' Exit Try still runs the Finally, so the semaphore is released even when nothing
                ' is done.
                If Me.MediaPreviewControl.TransportStatus = SmoothEditTransportStatusEnum.Seeking Then Exit Try
                If Me.MediaPreviewControl.HasMediaSelection Then
                    ' Any selection is replaced by one at the current position with a zero
                    ' TimeSpan before the seek.
                    Me.MediaPreviewControl.SetSelection(Me.MediaPreviewControl.CurrentPosition, TimeSpan.Zero)
                End If

                ' At position zero or before, a jog does not seek; it only starts playback when
                ' the transport is stopped or paused.
                If Me.MediaPreviewControl.CurrentPosition <= TimeSpan.Zero Then
                    Select Case Me.MediaPreviewControl.TransportStatus
                        Case SmoothEditTransportStatusEnum.Stopped, SmoothEditTransportStatusEnum.Paused
                            Me.MediaPreviewControl.Play()
                    End Select
                Else
                    ' Each jog step moves exactly one second, and playback resumes after the seek
                    ' finishes.
                    Select Case jog
                        Case IJogable.JogDirection.Forward
                            Await Me.MediaPreviewControl.SeekForwardAsync(TimeSpan.FromSeconds(1))

                        Case IJogable.JogDirection.Back
                            Await Me.MediaPreviewControl.SeekBackwardAsync(TimeSpan.FromSeconds(1))
                    End Select
                    Me.MediaPreviewControl.Play()
                End If
            Catch

            Finally
                Me._DoingJogShuffleSemaphore.Release()
            End Try
        End If
    End Sub

    Public Sub DoShuttleStart(shuttleAmount As Integer) Implements IJogable.DoShuttleStart

        ' Nothing happens while a seek is in progress; otherwise playing media is paused so the
        ' shuttle can move the position.
        If Not (Me.MediaPreviewControl.TransportStatus = SmoothEditTransportStatusEnum.Seeking) Then
            If (Me.MediaPreviewControl.TransportStatus = SmoothEditTransportStatusEnum.Playing) Then
                ' The toggle is not awaited, so the selection is collapsed without waiting for the
                ' pause to take effect.
                Me.MediaPreviewControl.PlayPauseToggleAsync()
            End If

            If (Me.MediaPreviewControl.HasMediaSelection) Then
                Me.MediaPreviewControl.SetSelection(Me.MediaPreviewControl.CurrentPosition, TimeSpan.Zero)
            End If
        End If

    End Sub
    Public Sub DoShuttleFinish() Implements IJogable.DoShuttleFinish
    End Sub

    Public Sub DoPlayPause() Implements IJogable.DoPlayPause

        ' The selection is collapsed only when resuming from pause, never when pausing.
        If (Me.MediaPreviewControl.TransportStatus = SmoothEditTransportStatusEnum.Paused) Then

            If (Me.MediaPreviewControl.HasMediaSelection) Then
                Me.MediaPreviewControl.SetSelection(Me.MediaPreviewControl.CurrentPosition, TimeSpan.Zero)
            End If

        End If

        Me.MediaPreviewControl.PlayPauseToggleAsync()

    End Sub

    Public Sub DoPlayHook() Implements IJogable.DoPlayHook

        ' The command is executed only when CanExecute allows it; otherwise the button press is
        ' ignored.
        If (Me.MediaPreviewControl.PlayHookCommand.CanExecute) Then
            Me.MediaPreviewControl.PlayHookCommand.Execute()
        End If

    End Sub

    Public Sub DoStop() Implements IJogable.DoStop

        ' Same CanExecute guard as DoPlayHook.
        If (Me.MediaPreviewControl.StopPlaybackCommand.CanExecute) Then
            Me.MediaPreviewControl.StopPlaybackCommand.Execute()
        End If

    End Sub

    Private WithEvents _HardwareManager As HardwareManager

    ''' <summary>
    ''' Master controller doing start/stop volume, jog shuffle, shuttle (local vs remote)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property HardwareManager As HardwareManager
        Get
            Return _HardwareManager
        End Get
        Set(value As HardwareManager)
            ' Notifies only on a change, but when the field is Nothing it always assigns and
            ' notifies, even if the new value is also Nothing.
            If _HardwareManager Is Nothing OrElse Not _HardwareManager.Equals(value) Then
                _HardwareManager = value
                NotifyPropertyChanged("HardwareManager")
            End If
        End Set
    End Property

    Private Sub _HardwareManager_LineEvent(sender As HardwareManager, lineAssignment As HardwareManager.LineAssignment, ev As HardCoreClient6.HardwareEvent) Handles _HardwareManager.LineEvent
        ' Lines from this manager trigger on release only when their assignment has a clear
        ' action.
        ProcessHwLineAssignmentEventAsync(lineAssignment.Assignment, ev.IsOn, lineAssignment.Assignment.HasClearAction, lineAssignment.Address.LineIndex)
    End Sub
    ''' <summary>
    ''' Lines from other devices always pass triggerOnClear as True, so both on and off transitions
    ''' act.
    ''' </summary>
    Private Sub _HardwareManager_OtherDeviceLineEvent(sender As HardwareManagerBase, e As HardwareManager.OtherDeviceLineEventArgs) Handles _HardwareManager.OtherDeviceLineEvent
        'basically we're going to treat is as active as we want all lines to work regardless.  might need to revisit this decision later
        ProcessHwLineAssignmentEventAsync(e.Assignment, e.IsOn, True, e.SourceReference)
    End Sub
    Private Sub ProcessHwLineAssignmentEventAsync(assignment As LineAssignmentBase, isOn As Boolean, triggerOnClear As Boolean, sourceReference As String)
        If Not Me.Dispatcher.CheckAccess() Then
            ' Invoke is synchronous, so the worker thread waits until the UI thread has handled
            ' the event.
            Me.Dispatcher.Invoke(Sub() ProcessHwLineAssignmentEventAsync(assignment, isOn, triggerOnClear, sourceReference))
            Exit Sub
        End If
        ' Hardware events can arrive off the UI thread, so the handling runs through the
        ' Dispatcher. Only the focused preview window reacts to control lines.
        If Not Me.Dispatcher.Invoke(Function() Me.IsActive) Then
            Exit Sub
        End If
        ' An off event is ignored unless the caller allowed triggering on clear.
        If isOn OrElse triggerOnClear Then
            'life is good!  lets do shits
            Dim il As MediaEditorControl = Nothing

            ' Only editor assignments are handled; any other assignment type is ignored.
            Select Case assignment.AssignmentType
                Case HardwareManagerBase.LineAssignmentTypeEnum.FromMediaEditor
                    il = CType(assignment, MediaEditorControl)
                    Dim myt As MediaPreviewView = MediaPreviewControl
                    Select Case il.Action
                        Case MediaEditorControl.ActionEnum.Play
                            If (myt.PlayPauseCommand.CanExecute) Then
                                myt.PlayPauseCommand.Execute()
                            End If
                        Case MediaEditorControl.ActionEnum.PlayHook
                            If (myt.PlayHookCommand.CanExecute) Then
                                myt.PlayHookCommand.Execute()
                            End If
                        Case MediaEditorControl.ActionEnum.MarkInStart
                            If (myt.MediaItem IsNot Nothing) Then
                                ' Setting the intro can push the extro later. For example, with
                                ' intro end 12.5 s and extro start 12.0 s, the extro start moves
                                ' to 12.51 s, so the intro always ends before the extro begins.
                                myt.MediaItem.Intro.Start = myt.CurrentPosition
                                If myt.MediaItem.Intro.End > myt.MediaItem.Extro.Start Then
                                    myt.MediaItem.Extro.Start = myt.MediaItem.Intro.End.Add(TimeSpan.FromSeconds(0.01))
                                End If
                                myt.MediaItem.CheckTimings()
                                myt.UpdateMarkers()
                            End If
                        Case MediaEditorControl.ActionEnum.MarkInEnd
                            If (myt.MediaItem IsNot Nothing) Then
                                myt.MediaItem.Intro.End = myt.CurrentPosition
                                If myt.MediaItem.Intro.End > myt.MediaItem.Extro.Start Then
                                    myt.MediaItem.Extro.Start = myt.MediaItem.Intro.End.Add(TimeSpan.FromSeconds(0.01))
                                End If
                                myt.MediaItem.CheckTimings()
                                myt.UpdateMarkers()
                            End If

                        Case MediaEditorControl.ActionEnum.MarkExtroStart
                            If (myt.MediaItem IsNot Nothing) Then
                                ' The extro always runs from the current position to the end of
                                ' the media. If that start is before the intro end, the intro end
                                ' is pulled back to 10 ms before it.
                                myt.MediaItem.Extro.SetStartAndEnd(myt.CurrentPosition, myt.MediaItem.MediaLength.End)
                                If myt.MediaItem.Extro.Start < myt.MediaItem.Intro.End Then
                                    myt.MediaItem.Intro.End = myt.MediaItem.Extro.Start.Subtract(TimeSpan.FromSeconds(0.01))
                                End If
                                myt.MediaItem.CheckTimings()
                                myt.UpdateMarkers()
                            End If

                        Case MediaEditorControl.ActionEnum.MarkHookStart
                            If (myt.MediaItem IsNot Nothing) Then
                                ' Hook marks are set without adjusting the intro or extro;
                                ' CheckTimings and UpdateMarkers then validate the item and
                                ' redraw.
                                myt.MediaItem.Hook.Start = myt.CurrentPosition
                                myt.MediaItem.CheckTimings()
                                myt.UpdateMarkers()
                            End If

                        Case MediaEditorControl.ActionEnum.MarkHookEnd
                            If (myt.MediaItem IsNot Nothing) Then
                                myt.MediaItem.Hook.End = myt.CurrentPosition
                                myt.MediaItem.CheckTimings()
                                myt.UpdateMarkers()
                            End If
                    End Select
                    myt = Nothing
            End Select
        End If
    End Sub

    Public Async Sub DoShuttleChanged(shuttleAmount As Integer) Implements IJogable.DoShuttleChanged
        ' the wrapping around this called UI change event (ie mouse down, mouse drag)
        ' and here is the call that actually moves the position of the control.

        If Me.MediaPreviewControl.TransportStatus = SmoothEditTransportStatusEnum.Seeking OrElse Not Me._DoingJogShuffleSemaphore.Wait(0) Then
            Exit Sub
        End If

        Try
            ' Exit Sub inside the Try still runs the Finally, so a zero amount releases the
            ' semaphore without seeking or playing.
            If shuttleAmount = 0 Then
                Exit Sub
            ElseIf (shuttleAmount < 0) Then
                ' The shuttle amount is used as whole seconds. For example, -3 seeks back three
                ' seconds and +2 seeks forward two, and playback then resumes.
                Await Me.MediaPreviewControl.SeekBackwardAsync(TimeSpan.FromSeconds(Math.Abs(shuttleAmount)))
            Else
                Await Me.MediaPreviewControl.SeekForwardAsync(TimeSpan.FromSeconds(shuttleAmount))
            End If
            Me.MediaPreviewControl.Play()

        Catch

        Finally
            Me._DoingJogShuffleSemaphore.Release()

        End Try

    End Sub

    ''' <summary>
    ''' Overload that opens by media id, in contrast to the one above, which takes a loaded
    ''' MediaItem.
    ''' </summary>
    Public Async Function DisplayItemAsync(mediaId As Integer) As Task
        Await Me.MediaPreviewControl.OpenMediaAsync(mediaId)
    End Function

End Class

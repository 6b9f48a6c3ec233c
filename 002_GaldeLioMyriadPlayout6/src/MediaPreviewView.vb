' A WPF tile control that previews one media item through its own audio player and exposes timing
' editors for the item's media length, intro, hook and extro sections. The host pushes in the
' station id, the media engine and the layout XML. Setting the engine initialises the player, and
' clearing it closes the player. StartTile starts loading settings once the database and shared
' settings exist. CheckAndUpdateTimes and UpdateAudioPosition reconcile the shared _MediaItem with
' the state _Player reports. Edits in any timing editor come back through the WithEvents handlers
' as UpdateMarker calls.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.Ui.Extensions
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.SmoothStream6
Imports GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
Imports GaldeLio.MyriadMediaEditorCore6.UI

Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged, IViewTileStation, IViewTileDatabase, IViewTileEngine, GongSolutions.Wpf.DragDrop.IDropTarget

    Private _MyriadDatabase As MyriadDatabase

    Private _SharedSettings As SharedSettings

    Private _AttributesStationId As Integer

    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Set
            ' Only a real change is stored and announced. The view model, if one exists yet, is
            ' kept in step so both report the same station.
            If Not _AttributesStationId.Equals(Value) Then
                _AttributesStationId = value
                If _ViewModel IsNot Nothing Then
                    _ViewModel.AttributesStationId = _AttributesStationId
                End If
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _AttributesStationId
        End Get
    End Property

    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    Private _MediaEngine As MediaEngine

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Set
            ' The Is Nothing test lets the branch run whenever the current engine is empty, so
            ' assigning Nothing twice still reaches the Else branch and closes the player again.
            ' StopTile relies on the Nothing path to detach the player.
            If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
                _MediaEngine = value
                'We need to do this to make sure the player settings are set correctly.
                If _MediaEngine IsNot Nothing Then
                    ' MediaEngine here reads back the value just stored in _MediaEngine, so
                    ' settings come from the new engine.
                    Dim smoothStreamSettings = MediaEngine.Settings.SmoothStream
                    ' The player is bound to the engine's edit audio device, and its renderer id
                    ' is derived from that same uid, so preview audio goes to the edit output
                    ' rather than the main outputs.
                    Dim playerSettings As PlayerSettings = New PlayerSettings(MediaDeviceTypeEnum.MasterPreview, MediaEngine.Settings.MediaDevices.EditAudioUid, SmoothStreamMethods.GetSMXRenderDeviceIdFromUid(MediaEngine.Settings.MediaDevices.EditAudioUid), "Edit")
                    ' The player is re-initialised on every engine change, so it always uses the
                    ' current engine's settings.
                    _Player.InitialisePlayer(-1, playerSettings, MediaContentTypesEnum.Audio, 100, smoothStreamSettings)
                    '2021-07-28 also need to set the player to autoclose to false (we change this a lot to ensure we show correct information)
                    _Player.AutoCloseAtEnd = False
                    'make sure we can resolve media location in Media Preview View (so we can handle live events)
                    _Player.ResolveMediaLocationAsync = AddressOf ResolveMediaLocationAsync
                Else
                    'we do not await this, in order not to block the UI (and because we don't have an event to call back into)
                    Dim asyncTask = Task.Run(Async Function()
                                                 ' The close runs on a thread-pool task and is not
                                                 ' awaited, so the setter returns at once while the
                                                 ' player shuts down in the background.
                                                 Await _Player.ClosePlayerAsync()
                                             End Function)
                End If

                ' Listeners are notified for a Nothing value as well, so bindings see the engine
                ' being removed.
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _MediaEngine
        End Get
    End Property

    ''' <summary>
    ''' The watcher is created with this control at construction and lives as long as the control.
    ''' </summary>
    Private _MetricsWatcher As New ViewWatcher(Me)
    ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTileStation.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

    Public Sub StartTile() Implements IViewTileStation.StartTile
        ' Both the database and shared settings must be set first. Until then a start request is
        ' silently ignored and must be repeated.
        If _MyriadDatabase Is Nothing OrElse _SharedSettings Is Nothing Then Return 'not running yet, as we are not yet ready to start

        ' The settings load is started but not awaited, so StartTile returns before the settings
        ' are in place.
        LoadSettingsAsync()

    End Sub

    Public Sub RestartTile() Implements IViewTileStation.RestartTile
        ' A restart performs no stop first, so it only reloads settings over the current state.
        StartTile()
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTileStation.StopTile
        ' The item is cleared before the engine is dropped, so the timings detach while the player
        ' still exists. The unloading flag makes no difference here.
        ClearMediaItem()
        'NB: NULL is fine here, as we check the null value in the setter, and detach everything if we get null
        MediaEngine = Nothing
    End Sub

    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTileStation.SetXml
        ' False is returned only for a missing element. Absent keys fall back to defaults: -1 for
        ' lockToStationId, off for the progress, trigger and loop flags, and on for the four
        ' timing flags.
        If x Is Nothing Then Return False

        LockToStationId = XmlFn.ReadSettingFromXml(x, "lockToStationId", -1)
        ShowProgressOnWaveform = XmlFn.ReadSettingFromXml(x, "showProgressOnWaveform", False)
        ShowTriggerItems = XmlFn.ReadSettingFromXml(x, "showTriggerItems", False)
        ' Assigning ShowLoops also sets IsLoopsVisible, so loading a layout resets any visibility
        ' change made since.
        ShowLoops = XmlFn.ReadSettingFromXml(x, "showLoops", False)

        ShowMediaLengthTimings = XmlFn.ReadSettingFromXml(x, "showMediaLengthTimings", True)
        ShowIntroTimings = XmlFn.ReadSettingFromXml(x, "showIntroTimings", True)
        ShowHookTimings = XmlFn.ReadSettingFromXml(x, "showHookTimings", True)
        ShowExtroTiming = XmlFn.ReadSettingFromXml(x, "showExtroTiming", True)

        Return True

    End Function

    ''' <summary>
    ''' The same eight keys that SetXml reads are written here, so a layout saved here loads back
    ''' with identical values.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTileStation.GetXml
        Dim x = New XElement(XName.Get("mediaPreviewViewSettings"))

        x.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))
        x.Add(XmlFn.ToXElement(ShowProgressOnWaveform, "showProgressOnWaveform"))
        x.Add(XmlFn.ToXElement(ShowTriggerItems, "showTriggerItems"))
        x.Add(XmlFn.ToXElement(ShowLoops, "showLoops"))

        x.Add(XmlFn.ToXElement(ShowMediaLengthTimings, "showMediaLengthTimings"))
        x.Add(XmlFn.ToXElement(ShowIntroTimings, "showIntroTimings"))
        x.Add(XmlFn.ToXElement(ShowHookTimings, "showHookTimings"))
        x.Add(XmlFn.ToXElement(ShowExtroTiming, "showExtroTiming"))

        Return x

    End Function

    ''' <summary>
    ''' Makes the item's timings agree with the length the player reports, forcing a marker refresh
    ''' when the length was previously unknown. Assumes _MediaItem is set and the timing editors
    ''' have been attached for it.
    ''' </summary>
    Private Sub CheckAndUpdateTimes(updateMarkers As Boolean)
        With _MediaItem
            Select Case .ContentType
                ' These types take their timing from a related item instead of the player, so the
                ' player length is ignored for them.
                Case MediaContentTypesEnum.Advert, MediaContentTypesEnum.anad, MediaContentTypesEnum.AdFIL, MediaContentTypesEnum.Link
                    .UpdateTimingFromRelated()
                    Exit Sub
                Case MediaContentTypesEnum.LiveFeed, MediaContentTypesEnum.LiveStream
                    'Having found an example with a mediaLength that was wrong (buggy RDS data) we will no longer update the TotalLength in this way. (we could do b.TotalLength = .TotalLength to keep it unchanged and it will check the length is OK).
                    'We do not set the TotalLength for live feeds as this is not monitored and will be the duration since it was started.
                    Exit Sub
                Case MediaContentTypesEnum.Placeholder
                    Exit Sub
            End Select

            ' Held True while the sections are rewritten below, and cleared on both exits that
            ' follow.
            InhibitUpdatingMarkers = True
            Dim newTotalLength As TimeSpan

            ' A player with no media has no length to report, so the item's timings are left
            ' untouched.
            If _Player.State.Status = MediaPlayerState.StatusEnum.NoMedia Then
                InhibitUpdatingMarkers = False
                Exit Sub
            End If

            ' A negative length reported by the player is clamped to zero.
            newTotalLength = Max(_Player.State.MediaItem.TotalLength, TimeSpan.Zero)

            Dim currentTotalLength = .TotalLength
            If newTotalLength <> currentTotalLength Then
                ' A zero current length means the item had no known length. Media length then
                ' becomes the whole item, the extro becomes a zero-width point at the end, and
                ' markers are always redrawn. For example, with a new length of 3:00 you get media
                ' 0:00–3:00 and extro 3:00–3:00.
                If currentTotalLength = TimeSpan.Zero Then
                    .TotalLength = newTotalLength
                    .MediaLength.SetStartAndEnd(TimeSpan.Zero, newTotalLength)
                    .Extro.SetStartAndEnd(newTotalLength, newTotalLength)
                    updateMarkers = True
                Else
                    ' With an existing length, only the end bounds move. The media length and hook
                    ' editors hold their own overall bounds, so they are updated by hand.
                    .TotalLength = newTotalLength
                    .MediaLength.End = .TotalLength
                    _MediaLengthTimingEditor.OverallMediaLength.End = .TotalLength
                    _HookTimingEditor.OverallMediaLength.End = .TotalLength
                    ' The extro follows the new end only if it sat within 0.1 s of the old end.
                    ' Old 3:00, new 3:05, extro start 2:59.95: the extro is moved to 3:05. An
                    ' extro start of 2:50 is left alone.
                    If .Extro.Start >= currentTotalLength - TimeSpan.FromSeconds(0.1) Then
                        Debug.WriteLine($"Resetting the extro based on new total length")
                        .Extro.SetStartAndEnd(newTotalLength, newTotalLength)
                    End If
                End If
            End If
            ' This runs even when the length did not change, so the section timings are still
            ' checked on every call that gets this far.
            .CheckTimings()
            InhibitUpdatingMarkers = False
            If updateMarkers Then
                Me.UpdateMarkers()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Records the position and classifies it against the item's sections, testing extro first,
    ''' then middle, intro and pre-intro.
    ''' </summary>
    Private Sub UpdateAudioPosition(newPosition As TimeSpan, updateWaveDisplay As Boolean)
        CurrentPosition = newPosition

        If _MediaItem Is Nothing Then
            CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.NoSection
            Exit Sub
        Else
            With _MediaItem
                ' An extro start of zero counts as no extro, so such positions never fall in the
                ' Extro section.
                If .Extro.Start > TimeSpan.Zero And newPosition >= .Extro.Start Then
                    CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.Extro
                ElseIf newPosition >= .Intro.End Then
                    CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.Middle
                ElseIf newPosition >= .Intro.Start And newPosition <= .Intro.End Then
                    CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.Intro
                Else
                    ' Only positions before Intro.Start reach here.
                    CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.PreIntro
                End If
            End With
        End If
        Try
            'This gets called a LOT on playing item so making sure we are on the correct thread
            DispatchService.Invoke(Sub()

                                   End Sub)
        Catch ex As Exception
        End Try
    End Sub

#Region " Display settings"

    Private _showProgressOnWaveform As Boolean

    ''' <summary>
    ''' Stored in a plain field with change notification, unlike the timing flags below.
    ''' </summary>
    <ViewTileLayoutSetting, DisplayAttribute(Name:="Show progress on waveform", Description:="Show the progress of playback through the item by highlighting the waveform")>
    Public Property ShowProgressOnWaveform As Boolean
        Set
            If Not _showProgressOnWaveform.Equals(Value) Then
                _showProgressOnWaveform = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _showProgressOnWaveform
        End Get
    End Property

    ''' <summary>
    ''' This setting and the other timing flags are stored in dependency properties. Changes are
    ''' announced by WPF's property system rather than NotifyPropertyChanged, and setting them must
    ''' happen on the control's thread.
    ''' </summary>
    <ViewTileLayoutSetting, DisplayAttribute(Order:=91)>
    Public Property ShowMediaLengthTimings As Boolean
        Set
            Me.SetValue(ShowMediaLengthTimingsProperty, Value)
        End Set
        Get
            ' GetValue returns Object, which is converted to Boolean on return.
            Return Me.GetValue(ShowMediaLengthTimingsProperty)
        End Get
    End Property

    <ViewTileLayoutSetting, DisplayAttribute(Order:=92)>
    Public Property ShowIntroTimings As Boolean
        Set
            Me.SetValue(ShowIntroTimingsProperty, Value)
        End Set
        Get
            Return Me.GetValue(ShowIntroTimingsProperty)
        End Get
    End Property

    <ViewTileLayoutSetting, DisplayAttribute(Order:=93)>
    Public Property ShowHookTimings As Boolean
        Set
            Me.SetValue(ShowHookTimingsProperty, Value)
        End Set
        Get
            Return Me.GetValue(ShowHookTimingsProperty)
        End Get
    End Property

    <ViewTileLayoutSetting, DisplayAttribute(Order:=94)>
    Public Property ShowExtroTiming As Boolean
        Set
            Me.SetValue(ShowExtroTimingProperty, Value)
        End Set
        Get
            Return Me.GetValue(ShowExtroTimingProperty)
        End Get
    End Property

    Private _ShowTriggerItems As Boolean

    ''' <summary>
    ''' Only a real change is stored and announced.
    ''' </summary>
    <ViewTileLayoutSetting, DisplayAttribute(Order:=95)> Public Property ShowTriggerItems As Boolean
        Set
            If Not _ShowTriggerItems.Equals(Value) Then
                _ShowTriggerItems = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _ShowTriggerItems
        End Get
    End Property

    Private _ShowLoops As Boolean
    <ViewTileLayoutSetting>
    Public Property ShowLoops As Boolean
        Set
            ' Switching loops on or off also sets IsLoopsVisible. IsLoopsVisible can still be
            ' changed on its own afterwards without affecting this setting.
            If Not _ShowLoops.Equals(Value) Then
                _ShowLoops = Value
                IsLoopsVisible = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _ShowLoops
        End Get
    End Property

    Private _IsLoopsVisible As Boolean
    ''' <summary>
    ''' Holds the current loop visibility, which can differ from the saved ShowLoops setting.
    ''' </summary>
    Public Property IsLoopsVisible As Boolean
        Set
            If Not _IsLoopsVisible.Equals(Value) Then
                _IsLoopsVisible = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _IsLoopsVisible
        End Get
    End Property

#End Region

#Region " WaveformTimingEditors"

    ''' <summary>
    ''' Builds a fresh editor per section from the current item, replacing the previous ones. The
    ''' media length and hook editors are bounded by 0 to the total length, clamped at zero. The
    ''' intro and extro editors are bounded by the item's media length section. No loop editor is
    ''' created here, but all five editors are cleared when there is no item.
    ''' </summary>
    Private Sub AttachTimingEditors()

        If _MediaItem Is Nothing Then
            MediaLengthTimingEditor = Nothing
            IntroTimingEditor = Nothing
            HookTimingEditor = Nothing
            LoopInfoTimingEditor = Nothing
            ExtroTimingEditor = Nothing
        Else
            MediaLengthTimingEditor = New MyriadMediaEditorCore6.UI.MediaTimingEditor(_MediaItem.MediaLength, MediaItemTimingPointsEnum.MediaLength, New MediaTiming(TimeSpan.Zero, Max(_MediaItem.TotalLength, TimeSpan.Zero)))
            IntroTimingEditor = New MyriadMediaEditorCore6.UI.MediaTimingEditor(_MediaItem.Intro, MediaItemTimingPointsEnum.Intro, _MediaItem.MediaLength)
            HookTimingEditor = New MyriadMediaEditorCore6.UI.MediaTimingEditor(_MediaItem.Hook, MediaItemTimingPointsEnum.Hook, New MediaTiming(TimeSpan.Zero, Max(_MediaItem.TotalLength, TimeSpan.Zero)))
            ExtroTimingEditor = New MyriadMediaEditorCore6.UI.MediaTimingEditor(_MediaItem.Extro, MediaItemTimingPointsEnum.Extro, _MediaItem.MediaLength)
        End If
    End Sub

    '_MediaLengthTimingEditor
    Private WithEvents _MediaLengthTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor


    Public Property MediaLengthTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor
        Private Set
            ' Because the fields are WithEvents, replacing an editor moves the handlers below onto
            ' the new instance. The comparison uses MediaTimingEditor.Equals, and assigning
            ' Nothing over Nothing still raises a notification.
            If _MediaLengthTimingEditor Is Nothing OrElse Not _MediaLengthTimingEditor.Equals(Value) Then
                _MediaLengthTimingEditor = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _MediaLengthTimingEditor
        End Get
    End Property

    Private Sub _MediaLengthTimingEditor_TimingChangedEvent(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _MediaLengthTimingEditor.TimingChangedEvent
        ' A change in any part of the media length editor redraws only the MediaLength marker.
        UpdateMarker(MediaItemTimingPointsEnum.MediaLength)
    End Sub

    '_IntroTimingEditor
    Private WithEvents _IntroTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor

    Public Property IntroTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor
        Private Set
            If _IntroTimingEditor Is Nothing OrElse Not _IntroTimingEditor.Equals(Value) Then
                _IntroTimingEditor = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _IntroTimingEditor
        End Get
    End Property

    Private Sub _IntroTimingEditor_TimingChangedEvent(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _IntroTimingEditor.TimingChangedEvent

        ' The property name is compared in lower case, so "Middle" in any casing redraws the
        ' Middle marker. Every other change to the intro editor redraws the Intro marker.
        Select Case e.PropertyName.ToLower
            Case "middle"
                UpdateMarker(MediaItemTimingPointsEnum.Middle)
            Case Else
                UpdateMarker(MediaItemTimingPointsEnum.Intro)
        End Select
    End Sub

    '_HookTimingEditor
    Private WithEvents _HookTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor

    Public Property HookTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor
        Private Set
            If _HookTimingEditor Is Nothing OrElse Not _HookTimingEditor.Equals(Value) Then
                _HookTimingEditor = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _HookTimingEditor
        End Get
    End Property

    Private Sub _HookTimingEditor_TimingChangedEvent(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _HookTimingEditor.TimingChangedEvent
        ' A change in the hook editor redraws only the Hook marker.
        UpdateMarker(MediaItemTimingPointsEnum.Hook)
    End Sub

    '_LoopInfoTimingEditor
    Private WithEvents _LoopInfoTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor

    Public Property LoopInfoTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor
        Private Set
            If _LoopInfoTimingEditor Is Nothing OrElse Not _LoopInfoTimingEditor.Equals(Value) Then
                _LoopInfoTimingEditor = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _LoopInfoTimingEditor
        End Get
    End Property

    Private Sub _LoopInfoTimingEditor_TimingChangedEvent(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _LoopInfoTimingEditor.TimingChangedEvent
        ' A change in the loop editor redraws only the LoopInfo marker.
        UpdateMarker(MediaItemTimingPointsEnum.LoopInfo)
    End Sub

    '_ExtroTimingEditor
    Private WithEvents _ExtroTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor

    Public Property ExtroTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor
        Private Set
            If _ExtroTimingEditor Is Nothing OrElse Not _ExtroTimingEditor.Equals(Value) Then
                _ExtroTimingEditor = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _ExtroTimingEditor
        End Get
    End Property

    Private Sub _ExtroTimingEditor_TimingChangedEvent(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ExtroTimingEditor.TimingChangedEvent
        ' A change in the extro editor redraws only the Extro marker.
        UpdateMarker(MediaItemTimingPointsEnum.Extro)
    End Sub

    ''' <summary>
    ''' Unlike the section editors, this has a public setter. AttachTimingEditors does not touch it,
    ''' so it can still point at an editor from the previous item.
    ''' </summary>
    Private _SelectedTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor
    Public Property SelectedTimingEditor As MyriadMediaEditorCore6.UI.MediaTimingEditor
        Set
            If _SelectedTimingEditor Is Nothing OrElse Not _SelectedTimingEditor.Equals(Value) Then
                _SelectedTimingEditor = Value
                NotifyPropertyChanged()
            End If
        End Set
        Get
            Return _SelectedTimingEditor
        End Get
    End Property

#End Region

End Class

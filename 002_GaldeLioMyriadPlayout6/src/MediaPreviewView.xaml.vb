' A WPF tile control that previews and edits one media item's timings, loops and details, and is
' tied to a station, a user and a database. Assigning MediaItem passes the item to the SmoothEdit
' view model, calls AttachTimingEditors, rebuilds the sorted loop list and re-queries every
' delegate command. Change events from the item and the view model all lead to IsEdited, except
' for excluded property names or while loading. StationId and LockToStationId share state: a
' non-negative lock overrides the free station, and the stored station is pushed to the view
' model.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEditorCore6
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadAXWrappers
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Threading
Imports System.Windows.Threading
Imports Prism.Commands
Imports System.Data.SqlClient
Imports GaldeLio.Multimedia6
Imports System.Linq
Imports System.Windows
Imports System.Windows.Data
Imports GaldeLio.MyriadDatabaseCore6
Imports GongSolutions.Wpf.DragDrop
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports System.Xml.Serialization
Imports MyriadDatabase = GaldeLio.MyriadDatabaseCore6.MyriadDatabase

Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl
    Implements IViewTileStation, IViewTileEngine, IViewTileDatabase, IDropTarget, INotifyPropertyChanged

    ''' <summary>
    ''' Raised by NotifyPropertyChanged so XAML bindings on this control refresh.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Declared WithEvents, so each new MediaItem assignment moves the Handles _MediaItem handlers
    ''' below from the old item to the new one.
    ''' </summary>
    Private WithEvents _MediaItem As MediaItem
    ''' <summary>
    ''' Created when the field is initialised, so the view model and its handlers exist before any
    ''' MediaItem, user or station is set.
    ''' </summary>
    Private WithEvents _ViewModel As New SmoothEditViewModel
    Private _TileTitle As String
    Private _HasRibbon As Boolean
    Private _IsRibbonMinimised As Boolean
    Private _CurrentUser As MyriadUser
    Private _LockToStationId As Integer
    Private _StationId As Integer
    Private _InhibitUpdatingMarkers As Boolean
    Private _EditorUpdatingTiming As MediaItemTimingPointsEnum
    Private _EditorMarkersBeingUpdated As Boolean
    Private _ProcessingEndOperation As Boolean
    Private _RightMouseDownPosition As TimeSpan?
    Private _ScanningWaveform As Boolean
    Private WithEvents _Player As New MediaPlayerLocal
    Private _CurrentLevels As LevelsStructure
    Private _LastProgressPercent As Double
    Private WithEvents _Progress As New ProgressClass
    Private _ProgressVisible As Boolean
    Private _IsScanningForGain As Boolean
    Private _IsLoading As Boolean
    Private _IsSaving As Boolean
    Private _IsWorking As Boolean
    ''' <summary>
    ''' Initial and maximum count of one, so at most one holder at a time.
    ''' </summary>
    Private ReadOnly _CueingSemaphore As New SemaphoreSlim(1, 1)
    Private _HasMediaSelection As Boolean
    Private _SelectedStartTime As TimeSpan
    Private _SelectedLength As TimeSpan
    Private _CurrentPosition As TimeSpan
    Private _CurrentPositionProgress As Single
    Private _CurrentPositionSection As MediaPlayerState.CurrentSectionEnum
    Private WithEvents _CopyAudioFile As CopyAudioFileNAudio
    Private WithEvents _PeakFile As PeakFile
    Private _IsEdited As Boolean
    Private _EditorDoingAction As Boolean
    Private _PlayMode As PSQAudioEditorAx.PlayModeEnum
    Private _TransportStatus As SmoothEditTransportStatusEnum
    ''' <summary>
    ''' Also a one-slot gate, separate from the cueing gate.
    ''' </summary>
    Private ReadOnly _SeekInProgressSemaphore As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' WithEvents, so replacing Loops rewires any Handles _Loops handlers to the new collection.
    ''' </summary>
    Private WithEvents _Loops As TrulyObservableCollection(Of MediaLoopTiming)
    Private _NudgeLoopTimingActive As Boolean

    ''' <summary>
    ''' Shadows hides any inherited member of the same name. When no name is given, CallerMemberName
    ''' supplies the calling member's name, so a call from a property setter reports that property.
    ''' </summary>
    Protected Friend Shadows Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Content Dependency Properties"
    ' Dependency properties
    Public Shared ReadOnly ShowMediaLengthTimingsProperty As DependencyProperty = DependencyProperty.Register("ShowMediaLengthTimings", GetType(Boolean), GetType(MediaPreviewView), New PropertyMetadata(Nothing))

    Public Shared ReadOnly ShowIntroTimingsProperty As DependencyProperty = DependencyProperty.Register("ShowIntroTimings", GetType(Boolean), GetType(MediaPreviewView), New PropertyMetadata(Nothing))

    Public Shared ReadOnly ShowHookTimingsProperty As DependencyProperty = DependencyProperty.Register("ShowHookTimings", GetType(Boolean), GetType(MediaPreviewView), New PropertyMetadata(Nothing))

    Public Shared ReadOnly ShowExtroTimingProperty As DependencyProperty = DependencyProperty.Register("ShowExtroTiming", GetType(Boolean), GetType(MediaPreviewView), New PropertyMetadata(Nothing))

#End Region

#Region "public properties viewModel"

    Private Sub _MediaItem_CopyrightPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _MediaItem.CopyrightPropertyChanged
        IsEdited = True
    End Sub

    ''' <summary>
    ''' This handler marks the item edited even while _IsLoading is set, unlike the general
    ''' PropertyChanged handler. Every timing change rebuilds the markers and redraws the waveform.
    ''' </summary>
    Private Sub _MediaItem_MediaTimingPropertyChangedEvent(sender As MediaTiming, e As PropertyChangedEventArgs) Handles _MediaItem.MediaTimingPropertyChangedEvent
        ' Is compares object identity, so only the item's own MediaLength object triggers
        ' CheckTimings, and only when its Length changes.
        If sender Is _MediaItem.MediaLength And e.PropertyName = "Length" Then
            _MediaItem.CheckTimings()
        End If
        ' The hook timing decides whether the hook can be sent, so its command must re-query
        ' CanExecute.
        If sender Is _MediaItem.Hook Then
            SendHookToPlayerCommand.RaiseCanExecuteChanged()
        End If
        _MediaItem.CreateMarkersFromTiming()
        WaveFormDisplay.UpdateDisplay(True)
        IsEdited = True
    End Sub

    Private Sub _MediaItem_NotesPropertyChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _MediaItem.NotesPropertyChanged
        IsEdited = True
        ' Raised under the indexer-style name so bindings that use NotesByType with an index
        ' refresh.
        NotifyPropertyChanged("NotesByType[]")
    End Sub

    Private Sub _MediaItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _MediaItem.PropertyChanged
        ' Names in the first case do nothing extra and fall through to the edited check, as do any
        ' unlisted names. ContentType also refreshes IsPlayableContentType. ImageLocations and
        ' CommandText leave without marking the item edited.
        Select Case e.PropertyName
            Case "ItemTitle", "Artists", "Intro", "Hook", "Loops", "NowPlayingItems", "Extro", "ItemType"
            Case "ContentType"
                NotifyPropertyChanged("IsPlayableContentType")
            Case "ImageLocations", "CommandText"
                Exit Sub
        End Select
        ' While loading, no property change counts as an edit.
        If Not _IsLoading Then
            IsEdited = True
        End If
    End Sub

    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Private Set(value As MediaItem)
            ' When the current item is Nothing the block always runs, even if value is also
            ' Nothing; in that case Loops is set to Nothing.
            If _MediaItem Is Nothing OrElse Not _MediaItem.Equals(value) Then
                _MediaItem = value
                ViewModel.MediaItem = _MediaItem
                NotifyPropertyChanged("MediaItem")
                NotifyPropertyChanged("IsPlayableContentType")
                AttachTimingEditors()
                If _MediaItem IsNot Nothing Then
                    ' Loop visibility starts from ShowLoops and is forced on when the item already
                    ' has loops. For example, ShowLoops False with two loops gives True.
                    IsLoopsVisible = ShowLoops
                    Dim loopsView As CollectionView
                    With _MediaItem
                        If .Loops.Count > 0 Then
                            IsLoopsVisible = True
                        End If
                        ' The non-short-circuit Or and And evaluate every operand.
                        Dim hasTimingMediaIds As Boolean = .Intro.StartMediaId <> 0 Or .Intro.MiddleMediaId <> 0 Or .Intro.EndMediaId <> 0 Or .Hook.StartMediaId <> 0 Or .Hook.EndMediaId <> 0 Or .Extro.StartMediaId <> 0
                        Dim hasLengthMediaIds As Boolean = .MediaLength.StartMediaId <> 0 Or .MediaLength.EndMediaId <> 0
                        ' Trimmed means a positive total length and either a start after zero or
                        ' an end that ModGeneral.IsTimeNear does not place within 0.01 of the
                        ' total. For example, total 3:00, start 0:00, end 2:50 gives True.
                        Dim isTrimmed As Boolean = .TotalLength > TimeSpan.Zero And (.MediaLength.Start > TimeSpan.Zero Or Not ModGeneral.IsTimeNear(.MediaLength.End, .TotalLength, 0.01))
                        ' Loops becomes a new TrulyObservableCollection built from the item's
                        ' loops, so the loop list gets a fresh collection object.
                        Loops = New TrulyObservableCollection(Of MediaLoopTiming)(.Loops)
                    End With
                    ' The default view belongs to whatever Loops assignment bound to LoopsListbox.
                    ' GetDefaultView returns Nothing when ItemsSource is Nothing, hence the check
                    ' before sorting by Start.
                    loopsView = CType(CollectionViewSource.GetDefaultView(LoopsListbox.ItemsSource), CollectionView)
                    If loopsView IsNot Nothing Then
                        loopsView.SortDescriptions.Add(New SortDescription("Start", ListSortDirection.Ascending))
                    End If
                Else
                    Loops = Nothing
                End If
                ' Command availability depends on the current item, so every delegate command
                ' re-queries CanExecute after a swap.
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property

    Public ReadOnly Property ViewModel As SmoothEditViewModel
        Get
            Return _ViewModel
        End Get
    End Property

    Private Sub _ViewModel_IsEditedChanged(sender As SmoothEditViewModel, edited As Boolean) Handles _ViewModel.IsEditedChanged
        ' Only a True report raises IsEdited; False from the view model never clears it.
        If edited Then
            IsEdited = True
        End If
    End Sub

    Private Sub _ViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _ViewModel.PropertyChanged
        If Not ViewModel.IsLoading Then
            Select Case e.PropertyName
                Case "SchedulingInhibited"
            End Select
        End If
    End Sub
#End Region

#Region "View tile"

    Public ReadOnly Property TileTitle As String Implements IViewTileDatabase.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    Public ReadOnly Property HasRibbon As Boolean Implements IViewTileDatabase.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property

    Public Property IsRibbonMinimised As Boolean Implements IViewTileDatabase.IsRibbonMinimised
        Get
            Return _IsRibbonMinimised
        End Get
        Set(Value As Boolean)
            ' Raises a change only when the value actually differs.
            If Not _IsRibbonMinimised.Equals(Value) Then
                _IsRibbonMinimised = Value
                NotifyPropertyChanged("IsRibbonMinimised")
            End If
        End Set
    End Property

    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Private Set(value As MyriadDatabase)
            ' Notifies only on a real change, or whenever the current database is Nothing.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTileDatabase.SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(value As SharedSettings)
            If _SharedSettings Is Nothing OrElse Not _SharedSettings.Equals(value) Then
                _SharedSettings = value
                NotifyPropertyChanged("SharedSettings")
            End If
        End Set
    End Property

    Public Property CurrentUser As MyriadUser Implements IViewTileDatabase.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' The new user is also handed to the view model so both stay in step.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
                If ViewModel IsNot Nothing Then
                    ViewModel.CurrentUser = _CurrentUser
                End If
                If _CurrentUser IsNot Nothing Then
                    Dim smoothEditPreferences = _CurrentUser.Preferences.SmoothEdit
                End If
            End If
        End Set
    End Property

    Public Sub ProcessUserLoggingOut() Implements IViewTileDatabase.ProcessUserLoggingOut
    End Sub

    ''' <summary>
    ''' A negative value means no lock. A non-negative value is written through StationId; for
    ''' example, locking to 3 makes StationId report 3.
    ''' </summary>
    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(Value As Integer)
            If Not _LockToStationId.Equals(Value) Then
                _LockToStationId = Value
                If _LockToStationId >= 0 Then
                    StationId = _LockToStationId
                End If
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property

    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            ' The getter prefers the lock. For example, _StationId 5 with lock -1 returns 5, and
            ' with lock 2 returns 2.
            If _LockToStationId < 0 Then
                Return _StationId
            End If
            Return _LockToStationId
        End Get
        Set(Value As Integer)
            ' The incoming value is replaced by the lock only when a database is set. Without one,
            ' setting 7 under lock 2 stores 7 and sends 7 to the view model, while the getter
            ' still returns 2.
            If MyriadDatabase IsNot Nothing AndAlso _LockToStationId >= 0 Then
                Value = _LockToStationId
            End If
            If Not _StationId.Equals(Value) Then
                _StationId = Value
                If _ViewModel IsNot Nothing Then
                    ' The view model receives the stored _StationId, not the getter's
                    ' lock-adjusted value.
                    _ViewModel.StationId = _StationId
                End If
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

#End Region

End Class

' Hosts a quick audio recorder tile: an embedded ActiveX audio editor records, plays, imports
' dropped audio, optionally auto-processes the take, and saves it as a media item in the Myriad
' database. Commands gate on the editor's status plus the loading, edited and saving flags, and
' UpdateButtons or the IsEdited setter re-query them after each change. ClearDetails is the reset
' point used on load, on new item, before a drop and after a save; it offers to save unsaved edits
' first. Auto-process settings are copied from the user's preferences when CurrentUser is set and
' written back on logout.
Option Explicit On
Option Infer Off
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Multimedia6
Imports GaldeLio.Smx6
Imports GaldeLio.SmoothStream6
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands
Imports PSqAUDIOEDITOR2Lib

''' <summary>
''' Implements several tile interfaces so the host can hand it a database, a user, a media engine
''' and station ids, and accepts drags through IDropTarget; many interface members simply store the
''' value and raise PropertyChanged.
''' </summary>
Public Class QuickRecorderView
    Implements ComponentModel.INotifyPropertyChanged
    Implements IViewTileDatabase
    Implements IViewTileEditable
    Implements IViewTileEngine
    Implements IViewTileNotification
    Implements IViewRibbon
    Implements IDropTarget

    ''' <summary>
    ''' Notify of changes;
    ''' </summary>
    Private Sub NotifyPropertyChanged(propName As String)
        ' Every setter in this class routes change notification here; derived values such as
        ' TotalLengthString and IsNotLoading have no setter, so the setters of the values they
        ' depend on notify them explicitly.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Property CurrentUser As MyriadUser Implements IViewTileDatabase.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(Value As MyriadUser)
            ' Runs when no user is held yet, even if Value is also Nothing, or when the new user
            ' differs; a null new user leaves the auto-process settings as they were.
            If _CurrentUser Is Nothing OrElse (Not _CurrentUser.Equals(Value)) Then
                _CurrentUser = Value
                If _CurrentUser IsNot Nothing Then
                    With _CurrentUser.Preferences.QuickRecorder
                        ' Seven preference values are copied into the settings object;
                        ' NormaliseLeveldB and the compressor fields are not read from preferences
                        ' and keep whatever they currently hold.
                        _AutoProcessSettings.AutoTop = .AutoTopRecordings
                        _AutoProcessSettings.AutoTopThresholdDb = .AutoTopRecordingsThresholdDb
                        _AutoProcessSettings.AutoTail = .AutoTailRecordings
                        _AutoProcessSettings.AutoTailThresholdDb = .AutoTailRecordingsThresholdDb
                        _AutoProcessSettings.Compand = .CompandRecordings
                        _AutoProcessSettings.Normalise = .NormaliseRecordings
                        _AutoProcessSettings.AutoExtro = .AutoExtroRecordings
                    End With
                End If
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property
    Dim _CurrentUser As MyriadUser
    Public ReadOnly Property HasRibbon As Boolean Implements IViewRibbon.HasRibbon, IViewTile.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property
    Public Property IsRibbonMinimised As Boolean Implements IViewRibbon.IsRibbonMinimised, IViewTile.IsRibbonMinimised
        Get
            Return _IsRibbonMinimised
        End Get
        Set(value As Boolean)
            If Not _IsRibbonMinimised.Equals(value) Then
                _IsRibbonMinimised = value
                NotifyPropertyChanged(NameOf(IsRibbonMinimised))
            End If
        End Set
    End Property
    Dim _HasRibbon As Boolean = True
    Dim _IsRibbonMinimised As Boolean
    ''' <summary>
    ''' get the Tile's title;
    ''' </summary>
    Public ReadOnly Property TileTitle As String Implements IMyriadViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property
    Private _TileTitle As String = PlayoutStringResources.QuickRecorderText
    ''' <summary>
    ''' store shared app settings
    ''' </summary>
    Public Property SharedSettings As SharedSettings Implements IMyriadViewTile.SharedSettings
    ''' <summary>
    ''' hold the Metrics watcher; Application Insights, etc
    ''' </summary>
    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IMyriadViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property
    ''' <summary>
    ''' Constructed with this view; the TrackEvent calls in SaveMediaItem and AutoProcessRecording
    ''' send their metrics through it.
    ''' </summary>
    Private _MetricsWatcher As New Common6.Metrics.ViewWatcher(Me)
#Region "Database"
    ''' <summary>
    ''' requests the ViewTile to store any user based preferences now as if the user logged out;
    ''' </summary>
    Public Sub ProcessUserLoggingOut() Implements IMyriadViewTile.ProcessUserLoggingOut
        ' Mirror of the CurrentUser setter: the same seven auto-process values are written back
        ' into the user's QuickRecorder preferences. With no user nothing is stored.
        If _CurrentUser Is Nothing Then Return
        With _CurrentUser.Preferences.QuickRecorder
            .AutoTopRecordings = _AutoProcessSettings.AutoTop
            .AutoTopRecordingsThresholdDb = _AutoProcessSettings.AutoTopThresholdDb
            .AutoTailRecordings = _AutoProcessSettings.AutoTail
            .AutoTailRecordingsThresholdDb = _AutoProcessSettings.AutoTailThresholdDb
            .CompandRecordings = _AutoProcessSettings.Compand
            .NormaliseRecordings = _AutoProcessSettings.Normalise
            .AutoExtroRecordings = _AutoProcessSettings.AutoExtro
        End With
    End Sub
    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(Value As MyriadDatabase)
            ' Replaces the database when none is held or when the new one differs; setting Nothing
            ' over a held database also counts as a change.
            If _MyriadDatabase Is Nothing OrElse (Not _MyriadDatabase.Equals(Value)) Then
                _MyriadDatabase = Value
                NotifyPropertyChanged(NameOf(MyriadDatabase))
            End If
        End Set
    End Property
    Dim _MyriadDatabase As GaldeLio.MyriadDatabaseCore6.MyriadDatabase
    ''' <summary>
    ''' references the application interface called back by the ViewTile;
    ''' </summary>
    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
    ''' <summary>
    ''' requests an edit of a particular media Id;
    ''' </summary>
    Public Event EditItem As IViewTileEditable.EditItemEventHandler Implements IViewTileEditable.EditItem
    ''' <summary>
    ''' Request to record a podcast or news audio;
    ''' </summary>
    Public Event RecordItem As IViewTileEditable.RecordItemEventHandler Implements IViewTileEditable.RecordItem
    ''' <summary>
    ''' Request the Importer ViewTile to open to Import specific files;
    ''' </summary>
    Public Event ImportFiles As IViewTileEditable.ImportFilesEventHandler Implements IViewTileEditable.ImportFiles
    ''' <summary>
    ''' Request the Publisher ViewTile to open and begin to process a particular item;
    ''' </summary>
    Public Event PublishItem As IViewTileEditable.PublishItemEventHandler Implements IViewTileEditable.PublishItem
#End Region
#Region "Media Engine"
    ''' <summary>
    ''' holds the Media Engine interface;
    ''' </summary>
    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
    ''' <summary>
    ''' temporary media list which the media pad gets and sets things to;
    ''' </summary>
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList
#End Region
#Region "Notification"
    ''' <summary>
    ''' Holds what currently selected Station id is selected;
    ''' </summary>
    Public Property LockToStationId As Integer Implements IViewTileNotification.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(value As Integer)
            If Not _LockToStationId.Equals(value) Then
                _LockToStationId = value
                ' A non-negative lock also forces StationId to the locked value; a negative lock
                ' means unlocked, so StationId is left alone.
                If _LockToStationId >= 0 Then StationId = _LockToStationId
                NotifyPropertyChanged(NameOf(LockToStationId))
            End If
        End Set
    End Property
    ''' <summary>
    ''' -1 means no lock; both LockToStationId and StationId treat any negative value as unlocked.
    ''' </summary>
    Private _LockToStationId As Integer = -1
    ''' <summary>
    ''' holds the Station Id of the station to update the media for;
    ''' </summary>
    Public Property StationId As Integer Implements IViewTileNotification.StationId
        Get
            ' While a lock is set it wins over the stored id; for example with _LockToStationId =
            ' 3 and _StationId = 5 this returns 3.
            If _LockToStationId < 0 Then
                Return _StationId
            Else
                Return _LockToStationId
            End If
        End Get
        Set(value As Integer)
            ' Only with a database attached is the incoming value replaced by the lock; without
            ' one the raw value is stored, though the getter still reports the lock while it is
            ' non-negative.
            If MyriadDatabase IsNot Nothing Then
                If _LockToStationId >= 0 Then value = _LockToStationId
            End If
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged(NameOf(StationId))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stores the current Station Id that the attributes relate to;
    ''' </summary>
    Public Property AttributesStationId As Integer Implements IViewTileNotification.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
        Set(value As Integer)
            If Not _AttributesStationId.Equals(value) Then
                _AttributesStationId = value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stores the current Station Id that the Station Schedule ViewTile last changed to;
    ''' </summary>
    Private _StationId As Integer = -1
    ''' <summary>
    ''' holds the Station Id currently being viewed;
    ''' </summary>
    Private _AttributesStationId As Integer
    ''' <summary>
    ''' Event which requests the Main Control Window to send a notification to other recipients; for example, playlist edited, reordered, etc;
    ''' </summary>
    Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification
    ''' <summary>
    ''' stores event subscriptions or add own subscriptions;
    ''' </summary>
    Public ReadOnly Property EventSubscriber As EventSubscriber Implements IViewTileNotification.EventSubscriber
        Get
            Return _EventSubscriber
        End Get
    End Property
    Private _EventSubscriber As New EventSubscriber()
#End Region
#Region "Layouts"
    ''' <summary>
    ''' requests the ViewTile to load anything from its flag right now;
    ''' </summary>
    Public Sub StartTile() Implements IMyriadViewTile.StartTile
    End Sub
    ''' <summary>
    ''' requests the ViewTile flags to be reset from the XElement but NOT reload from the Layouts file;
    ''' </summary>
    Public Sub RestartTile() Implements IMyriadViewTile.RestartTile
    End Sub
    ''' <summary>
    ''' requests the ViewTile prepare to close and store anything it will need to at next restart;
    ''' </summary>
    ''' <param name="unloading">true if being fully unloaded</param>
    Public Sub StopTile(unloading As Boolean) Implements IMyriadViewTile.StopTile
        ' Deletes the pre-auto-process backup WAV so it does not outlive the tile.
        CleanupPreAutoProcessTempFile()
    End Sub
    ''' <summary>
    ''' requests the ViewTile populate its flags from the XElement (or nothing) and reload from the Layouts file;
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IMyriadViewTile.SetXml
        ' A missing element resets CompactMode to false instead of keeping the previous value; the
        ' function reports success in every case.
        If x Is Nothing Then
            CompactMode = False
        Else
            CompactMode = XmlFn.ReadXmlValue(Of Boolean)(x, "compactMode", False)
        End If
        Return True
    End Function
    ''' <summary>
    ''' asks the ViewTile to return the XElement to store in the layouts file;
    ''' </summary>
    Public Function GetXml() As XElement Implements IMyriadViewTile.GetXml
        ' Writes only compactMode; SetXml reads back the same element name, with false as its
        ' default.
        Dim x As New XElement("quickRecorderSettings")
        x.Add(XmlFn.ToXElement(_CompactMode, "compactMode"))
        Return x
    End Function
    ''' <summary>
    ''' Marked as a layout setting and persisted through GetXml and SetXml.
    ''' </summary>
    <ViewTileLayoutSetting()> Public Property CompactMode As Boolean
        Get
            Return _CompactMode
        End Get
        Set(value As Boolean)
            If Not _CompactMode.Equals(value) Then
                _CompactMode = value
                NotifyPropertyChanged(NameOf(CompactMode))
            End If
        End Set
    End Property
    Private _CompactMode As Boolean
#End Region
    ''' <summary>
    ''' Decides the drag effect without changing the recording: a file list gives Copy only if at
    ''' least one file's extension maps to audio, and a database object gives Copy only for a media
    ''' content item; anything else is marked NotHandled so other targets may take it.
    ''' </summary>
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If dropInfo Is Nothing Then
            dropInfo.NotHandled = True
            Return
        End If
        If dropInfo.Data Is Nothing Then
            Try ' this may be a file from explorer becos we could not get the object;
                Dim FileName As IEnumerable(Of String) = DirectCast(dropInfo.Data, DataObject).GetFileDropList().Cast(Of String)()
                ' Any stops at the first audio file, so a list holding one text file and one WAV
                ' still yields Copy.
                dropInfo.Effects = If(FileName.Any(Function(item) MultimediaApi.GetMediaTypeFromFileExtension(item) = MultimediaApi.MediaTypeEnum.Audio), DragDropEffects.Copy, DragDropEffects.None)
            Catch ex As Exception
                dropInfo.NotHandled = True
                Return
            End Try
        Else
            ' GetMediaItemFromObject turns the dragged payload into a MediaItem; a null result or
            ' a content type other than media leaves the drop unhandled.
            Dim DroppedItem As MediaItem = MyriadDatabaseCore6.UI.DbCoreUIShared.GetMediaItemFromObject(dropInfo.Data)
            If DroppedItem Is Nothing OrElse (Not DroppedItem.ContentType = MediaContentTypesEnum.media) Then
                dropInfo.NotHandled = True
                Return
            End If
            dropInfo.Effects = DragDropEffects.Copy
        End If
    End Sub

    ''' <summary>
    ''' Loads one dropped audio source into a fresh editor document: from a file list only the first
    ''' audio file is used, from a database object its MediaLocation. The file must contain positive
    ''' audio length, and ClearDetails must succeed, which may prompt the user to save or cancel,
    ''' before anything is pasted.
    ''' </summary>
    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        Dim FileName As String = ""
        If dropInfo Is Nothing Then
            dropInfo.NotHandled = True
            Return
        End If
        If dropInfo.Data Is Nothing Then
            Try ' this may be a file from explorer becos we could not get the object;
                Dim FileName1 As IEnumerable(Of String) = DirectCast(dropInfo.Data, DataObject).GetFileDropList().Cast(Of String)()
                ' FirstOrDefault picks the first entry whose extension maps to audio; Nothing
                ' means no entry did, so the drop is refused.
                Dim FileName0 As String = FileName1.FirstOrDefault(Function(item) MultimediaApi.GetMediaTypeFromFileExtension(item) = MultimediaApi.MediaTypeEnum.Audio)
                If FileName0 Is Nothing Then
                    dropInfo.Effects = DragDropEffects.None
                    Return
                End If
                FileName = CStr(FileName0)
            Catch ex As Exception
                dropInfo.Effects = DragDropEffects.None
                Return
            End Try
        Else
            Dim DroppedItem As MediaItem = MyriadDatabaseCore6.UI.DbCoreUIShared.GetMediaItemFromObject(dropInfo.Data)
            If DroppedItem Is Nothing OrElse (Not DroppedItem.ContentType = MediaContentTypesEnum.media) Then
                dropInfo.Effects = DragDropEffects.None
                Return
            End If
            FileName = DroppedItem.MediaLocation
        End If
        ' A null result or a length of zero or less means there is no audio to import; the user is
        ' warned and the current take stays untouched.
        Dim Length1 As TimeSpanResult = MultimediaMethods.ReadAudioFileLength(FileName)
        If Length1 Is Nothing OrElse Length1?.Result <= TimeSpan.Zero Then
            MessageBox.Show(PlayoutStringResources.ThatFileDoesNotContainAnyAudioToBeImportedText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            dropInfo.Effects = DragDropEffects.None
            Return
        End If
        Using New WaitCursor()
            ' Clearing comes before the paste so the dropped audio replaces the current take
            ' instead of joining it; False means the save prompt was cancelled or the save failed,
            ' and the current recording stays.
            If Not ClearDetails(DetailsFlagsEnum.New) Then
                dropInfo.Effects = DragDropEffects.None
                Return
            End If
            Try
                Dim AudioType As AudioFormat.FormatTypeEnum = MultimediaMethods.GetAudioFormatTypeFromFileExtension(FileName)
                ' Opus sources are not pasted directly: NAudio first decodes them into a temporary
                ' WAV at 48 kHz with the source's channel count, and that WAV is pasted instead.
                If AudioType = AudioFormat.FormatTypeEnum.opus Then
                    Dim OpusFilename As String = GetTempFilename("wav")
                    Dim Format As AudioFormat = MultimediaMethods.ReadAudioFormatFromAudioFile(FileName)
                    ' The source format supplies the channel count for the decode; without it the
                    ' decode cannot be set up, so the user is warned and the drop refused.
                    If Format Is Nothing Then
                        MessageBox.Show(PlayoutStringResources.ThatOpusBasedFileDoesNotContainValidAudioToBeImportedText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                        dropInfo.Effects = DragDropEffects.None
                        Return
                    End If
                    DisplayProgressBar(PlayoutStringResources.DecompressingOpusText)
                    _CopyAudioFile = New CopyAudioFileNAudio
                    Dim Params As New CopyAudioFileParams With {
                        .DestinationFormat = New AudioFormat(AudioFormat.FormatTypeEnum.wav, AudioFormat.SamplerateEnum.rate48000, Format.Channels)
                    }
                    ' Only a successful decode is pasted; either way the copier is disposed, the
                    ' temporary WAV deleted and the progress bar hidden afterwards.
                    If _CopyAudioFile.CopyAudioFile(FileName, OpusFilename, Params, False) = CopyResultEnum.success Then
                        With _AxEditor
                            .Editor.PasteFromFile(OpusFilename)
                            .Editor.ZoomFull()
                        End With
                    End If
                    ' Setting the WithEvents field to Nothing detaches its handlers, so the
                    ' progress handlers no longer receive events from this copier.
                    _CopyAudioFile.Dispose()
                    _CopyAudioFile = Nothing
                    Try : DFSDelete(OpusFilename) : Catch ex As Exception : End Try
                    HideProgressBar()
                Else
                    With _AxEditor
                        .Editor.PasteFromFile(FileName)
                        .Editor.ZoomFull()
                    End With
                End If
                ' A successful paste marks the audio as edited, so the save prompt in ClearDetails
                ' and SaveMediaItemCommand see it, and HasRecording switches the primary action
                ' from record to play.
                dropInfo.Effects = DragDropEffects.Copy
                SetAudioEdited()
                HasRecording = True
            Catch ex As Exception
                dropInfo.Effects = DragDropEffects.None
            End Try
        End Using
    End Sub

#Region "Quick Recorder Functionality"
#Region "Properties"
    ''' <summary>
    ''' Title of the item being recorded;
    ''' </summary>
    Public Property ItemTitle As String
        Get
            Return _ItemTitle
        End Get
        Set(value As String)
            ' Each real change to the title counts as an edit; ClearDetails therefore calls
            ' ClearEdits after it blanks the title, or the cleared form would look edited.
            If _ItemTitle Is Nothing OrElse (Not _ItemTitle.Equals(value)) Then
                _ItemTitle = value
                SetTextEdited()
                NotifyPropertyChanged(NameOf(ItemTitle))
            End If
        End Set
    End Property
    Private _ItemTitle As String = ""
    ''' <summary>
    ''' returns a default title for a new recording;
    ''' </summary>
    Private Function GetNewTitle() As String
        ' Uses the current culture's general short date and time pattern "g", so the default title
        ' follows the machine's regional settings.
        Return String.Format(GeneralResources.Recorded0Text, DateTime.Now.ToString("g"))
    End Function
    ''' <summary>
    ''' holds the Media Id that the item will be saved against;
    ''' </summary>
    Public Property MediaId As Integer?
        Get
            Return _MediaId
        End Get
        Set(value As Integer?)
            ' The first test catches Nothing to a value, the Equals test every other difference,
            ' including a value to Nothing. Like the title, a changed id marks the item as edited.
            If (Not _MediaId.HasValue AndAlso value.HasValue) OrElse (Not _MediaId.Equals(value)) Then
                _MediaId = value
                SetTextEdited()
                NotifyPropertyChanged(NameOf(MediaId))
            End If
        End Set
    End Property
    Private _MediaId As Integer?
#End Region
#Region "Find next Media Id"
    ''' <summary>
    ''' Finds the next available empty Media Id and sets the text box to that;
    ''' </summary>
    Public Property FindNextEmptyMediaIdCommand As DelegateCommand = New DelegateCommand(Sub() FindNextEmptyMediaId())
    ''' <summary>
    ''' attempt to find next Media Id;
    ''' </summary>
    Private Function FindNextEmptyMediaId() As Boolean
        ' Asks the media store for the first free personal Media Id of the current user; 0 is
        ' treated as none found and leaves MediaId untouched. On success assigning MediaId also
        ' marks the item edited, and SaveMediaItem and DoSmoothEditAction rely on the True result.
        If MyriadDatabase Is Nothing Then Return False
        If MyriadDatabase.Media Is Nothing Then Return False
        Dim MediaId1 As Integer = MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(_CurrentUser, False)
        If MediaId1 = 0 Then Return False
        MediaId = MediaId1
        Return True
    End Function
#End Region
#Region "Time Properties"
    ''' <summary>
    ''' Holds a record of the total length of the media including the trim time;
    ''' </summary>
    Public Property TotalLength As TimeSpan
        Get
            Return _TotalLength
        End Get
        Set(value As TimeSpan)
            If Not _TotalLength.Equals(value) Then
                _TotalLength = value
                ' TotalLengthString has no field of its own, so its change is announced whenever
                ' the underlying length changes.
                NotifyPropertyChanged(NameOf(TotalLength))
                NotifyPropertyChanged(NameOf(TotalLengthString))
            End If
        End Set
    End Property
    Private _TotalLength As TimeSpan
    ''' <summary>
    ''' returns a string representation of the total Length following the last trim time;
    ''' eg, HH:MM:SS.MMM;
    ''' </summary>
    Public ReadOnly Property TotalLengthString As String
        Get
            ' Formats the length as hours, minutes, seconds and milliseconds through TrimmedTime.
            Return TrimmedTime(_TotalLength, TrimTimeParts.LHoursMinsSecsMilliseconds)
        End Get
    End Property
    ''' <summary>
    ''' Checks the total length and info of the copy buffer and updates the times on the windows;
    ''' </summary>
    Private Sub CheckAndUpdateTimes()
        ' Reads the length straight from the editor; called after a recording stops, after editor
        ' operations and on each meter event while recording, so the displayed length follows the
        ' take.
        Dim TotalLength1 As TimeSpan = _AxEditor.GetTotalLength()
        TotalLength = TotalLength1
    End Sub
#End Region
#Region "Temporary Path Override"
    Public Property TemporaryPathOverride As String
        Get
            Return _TemporaryPathOverride
        End Get
        Set(value As String)
            ' Nothing to any value counts as a change. A non-empty path is created on the spot; a
            ' failure to create it is ignored, so the folder may still be missing afterwards.
            If _TemporaryPathOverride Is Nothing OrElse (Not _TemporaryPathOverride.Equals(value)) Then
                _TemporaryPathOverride = value
                NotifyPropertyChanged(NameOf(TemporaryPathOverride))
                If _TemporaryPathOverride > "" Then
                    Try : Directory.CreateDirectory(_TemporaryPathOverride) : Catch ex As Exception : End Try
                End If
            End If
        End Set
    End Property
    Dim _TemporaryPathOverride As String
    ''' <summary>
    ''' Gets the temporary path to store audio;
    ''' </summary>
    Private Function GetAudioTempPath() As String
        ' In VB string comparison Nothing equals "", so the override is used only when non-empty;
        ' otherwise the system temporary folder is returned. It decides where the auto-process
        ' backup WAV goes.
        If _TemporaryPathOverride > "" Then Return _TemporaryPathOverride
        Return Path.GetTempPath
    End Function
#End Region
#Region "Properties"
    Private Sub QuickRecorderView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets the WPF Language from the thread's current culture so formatted values in the XAML
        ' follow regional settings.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ' The host and its ActiveX editor are built on the first Loaded only; later Loaded events
        ' just refresh command states and set _IsLoaded.
        If _EditorHost Is Nothing Then ' initialise the editor window if it's not there already - only once!;
            _EditorHost = New Forms.Integration.WindowsFormsHost()

            _AxEditor = New PSQAudioEditorAx
            With _AxEditor.Editor
                ' Waveform colours depend on the Telerik dark-theme flag; background, scales and
                ' font colours come from the Office2019 palette through ToRgb, while the selection
                ' background goes through ToRgbReversed.
                Dim Colours As AudioEditor2Colors = .Colors
                Colours.PlayCursor = 0
                Colours.Cursor = 0
                If TelerikMethods.Current.IsDarkTheme Then
                    Colours.DigitalWaveform = 10061943
                    Colours.AnalogWaveform = 10061943
                Else
                    Colours.DigitalWaveform = 16751523
                    Colours.AnalogWaveform = 16751523
                End If
                ' Setting the override to "" changes it from Nothing, which notifies but, being
                ' empty, creates no folder; LoadSettings and GetAudioTempPath then use their
                ' fallbacks.
                TemporaryPathOverride = ""
                Colours.SelectDigitalWaveform = 16777215
                Colours.SelectAnalogWaveform = 16777215
                Colours.Background = ToRgb(Telerik.Windows.Controls.Office2019Palette.Palette.MainBackgroundColor)
                Colours.Scales = ToRgb(Telerik.Windows.Controls.Office2019Palette.Palette.AlternativeBackgroundColor)
                Colours.Font = ToRgb(Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor)
                Colours.SelectBackground = ToRgbReversed(Telerik.Windows.Controls.Office2019Palette.Palette.AccentBackgroundColor)
                Colours.RangeMarkerBackground = 16756912
            End With
            ' Both axes use scale type 2 with grids off; DoClearDetails sets type 2 again each
            ' time a new document is made.
            With _AxEditor.Editor.ScaleX
                .Type = 2
                .Grid = False
                .Font = New stdole.StdFont With {
                    .Size = 14,
                    .Name = "Arial"
                }
            End With
            With _AxEditor.Editor.ScaleY
                .Type = 2
                .Grid = False
            End With
            Append("Disabling Mouse Marker Events")
            ' Marker mouse events are switched off here, and SaveMediaItem deletes any markers
            ' before writing.
            _AxEditor.Editor.MarkerMouseEventEnabled = False
            Append("Setting Transform Parameters")
            With _AxEditor.Editor.Transform
                .SmoothEnabled = True
                .SmoothTime = 3
            End With
            ' The ActiveX editor sits inside a WindowsFormsHost added to EditorHostGrid;
            ' LoadSettings must run after the editor exists, since it returns early without one.
            _EditorHost.Child = _AxEditor
            EditorHostGrid.Children.Add(_EditorHost)
            LoadSettings()
            ' Starts with an empty document in the database's primary format; nothing is edited
            ' yet, so no save prompt appears.
            ClearDetails(DetailsFlagsEnum.New)
        End If
        ' Re-evaluates every command now that the editor exists, because the CanExecute functions
        ' return False while _AxEditor is Nothing.
        RaiseAllDelegateCommandCanExecutes(Me)
        _IsLoaded = True
    End Sub

    ''' <summary>
    ''' Points the editor at the configured record and edit devices and at its temporary folder. It
    ''' returns True in every case, also when no editor exists; the GoTo keeps ExitMethod paired
    ''' with EnterMethod on that early path.
    ''' </summary>
    Public Function LoadSettings() As Boolean
        EnterMethod()
        If _AxEditor?.Editor Is Nothing Then GoTo EndFunction
        With _AxEditor.Editor
            Append("Settings Devices to " & My.Application.MediaEngine.Settings.MediaDevices.RecordAudioUid & ", " & My.Application.MediaEngine.Settings.MediaDevices.EditAudioUid)
            ' The editor's input number is the wave capture id plus one; for example capture id 0
            ' becomes Num 1.
            .DeviceInput.Num = CShort(SmoothStreamMethods.GetWaveInDeviceIdFromCaptureUid(My.Application.MediaEngine.Settings.MediaDevices.RecordAudioUid) + 1)
            Dim DeviceId As Integer = SmoothStreamMethods.GetSMXRenderDeviceIdFromUid(My.Application.MediaEngine.Settings.MediaDevices.EditAudioUid)
            ' An id of 1000 or more is mapped down before matching: 1203 gives (1203 - 1000) \ 100
            ' = 2, the integer division dropping the remainder.
            If DeviceId >= 1000 Then
                DeviceId = (DeviceId - 1000) \ 100
            End If
            If SmxDeviceEnumerator.RenderDevices IsNot Nothing AndAlso SmxDeviceEnumerator.RenderDevices.Count > 0 Then
                ' The output is matched by WaveDeviceId among the enumerated render devices and
                ' set to that id plus one; without a match Num is set to 0, and with no render
                ' devices the output number is left as it was.
                Dim Device As SmxDeviceInfo = SmxDeviceEnumerator.RenderDevices.Where(Function(d) d.WaveDeviceId = DeviceId).FirstOrDefault()
                If Device IsNot Nothing Then
                    .DeviceOutput.Num = CShort(Device.WaveDeviceId + 1)
                Else
                    .DeviceOutput.Num = 0
                End If
                If .DeviceOutput.Name <> "" Then
                End If
            End If
            ' The temporary folder comes from the override first, then the playout audio-editor
            ' setting when UseTemporaryFilesPath is on, else the system temp path.
            Dim Path As String = IO.Path.GetTempPath
            If _TemporaryPathOverride > "" Then
                Path = _TemporaryPathOverride
            Else
                With My.Application.PlayoutSettings.AudioEditor
                    If .UseTemporaryFilesPath Then Path = .TemporaryFilesPath
                End With
            End If
            ' A trailing backslash is appended when missing, so a folder name without a final
            ' separator gets one before it is handed to the editor.
            If CType(Path.LastOrDefault, String) <> "\" Then Path &= "\"
            Append("Setting Temporary Directory to " & Path)
            .TempDirectory = Path
        End With
EndFunction:
        ExitMethod()
        Return True
    End Function
#End Region
#Region "While Loading States"
    Private _IsLoading As Boolean
    Private _IsLoaded As Boolean
    Public Property IsLoading As Boolean
        Get
            Return _IsLoading
        End Get
        Private Set(value As Boolean)
            ' A change re-queries command states twice: once through
            ' RaiseAllDelegateCommandCanExecutes and again by reflecting over every public
            ' property whose type derives from DelegateCommandBase. Several CanExecute functions
            ' return False while loading, so they must see the new value.
            If Not _IsLoading.Equals(value) Then
                _IsLoading = value
                NotifyPropertyChanged(NameOf(IsLoading))
                NotifyPropertyChanged(NameOf(IsNotLoading))
                RaiseAllDelegateCommandCanExecutes(Me)
                ' The property array is copied into a list before iterating; a command property
                ' holding Nothing is skipped.
                For Each Prop As Reflection.PropertyInfo In New List(Of Reflection.PropertyInfo)(Me.GetType.GetProperties())
                    If Prop.PropertyType.IsSubclassOf(GetType(DelegateCommandBase)) Then
                        Dim Delegat As DelegateCommandBase = CType(Prop.GetValue(Me, Nothing), DelegateCommandBase)
                        If Delegat IsNot Nothing Then Delegat.RaiseCanExecuteChanged()
                    End If
                Next
            End If
        End Set
    End Property
    Public ReadOnly Property IsNotLoading As Boolean
        Get
            Return Not _IsLoading
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Holds the WAV saved just before auto-processing so that processing can be undone;
    ''' CleanupPreAutoProcessTempFile deletes it and clears the name.
    ''' </summary>
    Private _PreAutoProcessTempFilename As String
    Private Sub CleanupPreAutoProcessTempFile()
        ' The name is cleared only when the file existed and was deleted; a failed delete keeps
        ' the name so a later call can try again.
        If _PreAutoProcessTempFilename > "" AndAlso File.Exists(_PreAutoProcessTempFilename) Then
            Try
                File.Delete(_PreAutoProcessTempFilename)
                _PreAutoProcessTempFilename = ""
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region
#Region "Tracking edited status"
    Private _IsEdited As Boolean
    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Private Set(value As Boolean)
            If Not _IsEdited.Equals(value) Then
                _IsEdited = value
                ' CanExecute for save and new item depends on _IsEdited, so both are re-queried;
                ' BeginInvoke queues that work on the application dispatcher instead of running it
                ' inline.
                Application.Current.Dispatcher.BeginInvoke(
                    Sub()
                        SaveMediaItemCommand.RaiseCanExecuteChanged()
                        NewItemCommand.RaiseCanExecuteChanged()
                    End Sub)
                NotifyPropertyChanged(NameOf(IsEdited))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Call to track that text has been edited;
    ''' </summary>
    Public Sub SetTextEdited()
        ' Text and audio edits share the single IsEdited flag.
        IsEdited = True
    End Sub
    ''' <summary>
    ''' Call to track that audio has been edited;
    ''' </summary>
    Public Sub SetAudioEdited()
        IsEdited = True
    End Sub
    ''' <summary>
    ''' Call to track that there are no edits;
    ''' </summary>
    Public Sub ClearEdits()
        EnterMethod()
        ' Used after a successful save and at the end of ClearDetails, where it must come last
        ' because blanking the title and Media Id set the flag again.
        IsEdited = False
        ExitMethod()
    End Sub
#End Region
    Private _HasRecording As Boolean
    ''' <summary>
    ''' DoPrimaryAction reads this flag to choose between playing the take and starting a new
    ''' recording; recording and dropping set it, ClearDetails clears it.
    ''' </summary>
    Public Property HasRecording As Boolean
        Get
            Return _HasRecording
        End Get
        Set(value As Boolean)
            If Not _HasRecording.Equals(value) Then
                _HasRecording = value
                NotifyPropertyChanged(NameOf(HasRecording))
            End If
        End Set
    End Property
#Region "New Item"
    ''' <summary>
    ''' Inject a new item, clearing any details and saving if necessary;
    ''' </summary>
    Public Property NewItemCommand As DelegateCommand = New DelegateCommand(Sub() DoNewItem(), AddressOf CanDoNewItem)
    ''' <summary>
    ''' New item is blocked while recording, allowed during playback or pause, and when stopped only
    ''' if there are edits to save or discard; any other editor status disables it.
    ''' </summary>
    Private Function CanDoNewItem() As Boolean
        If _IsLoading Then Return False
        If _AxEditor Is Nothing Then Return False
        Select Case _AxEditor.Status
            Case PSQAudioEditorAx.PSQAudioEditorStatus.recording
                Return False
            Case PSQAudioEditorAx.PSQAudioEditorStatus.playing, PSQAudioEditorAx.PSQAudioEditorStatus.paused
                Return True
            Case PSQAudioEditorAx.PSQAudioEditorStatus.stopped
                If _IsEdited Then Return True
                Return False
            Case Else
                Return False
        End Select
    End Function
    Private Sub DoNewItem()
        ' The Boolean from ClearDetails is ignored; a cancelled prompt simply keeps the current
        ' item.
        ClearDetails(DetailsFlagsEnum.New)
    End Sub
    ''' <summary>
    ''' Values are 0, 1 and 2 in declaration order; only the NoPrompt bit is tested, so New on its
    ''' own still prompts. For example New Or NoPrompt = 3, and 3 And 2 is non-zero, which skips the
    ''' dialog.
    ''' </summary>
    <Flags>
    Public Enum DetailsFlagsEnum
        None
        [New]
        NoPrompt
    End Enum
    ''' <summary>
    ''' Clear details on screen to start processing a new item. If FlagSet.CancelNotSave then save is cancelled;
    ''' </summary>
    Public Function ClearDetails(flags As DetailsFlagsEnum) As Boolean
        ' Resets the recorder to an empty document: unsaved edits are offered for saving first,
        ' then the editor is closed, auto-process state and clipboard temp files are dropped,
        ' title and id are blanked, and a new document is made on the dispatcher thread. False
        ' means the user cancelled or the save failed, and nothing was cleared.
        EnterMethod()
        If _IsEdited Then
            Dim DoYouWantToSaveChangesYouMadeToRecordingQuestionText1 As String = PlayoutStringResources.DoYouWantToSaveChangesYouMadeToRecordingQuestionText
            If (flags And DetailsFlagsEnum.NoPrompt) = 0 Then
                Select Case MessageBox.Show(DoYouWantToSaveChangesYouMadeToRecordingQuestionText1, GetApplicationTitle(), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    ' No discards the edits and carries on with the clear.
                    Case MessageBoxResult.No
                    Case MessageBoxResult.Yes
                        ' A failed save stops the clear so the unsaved take is kept.
                        If Not SaveMediaItem() Then
                            ExitMethod("failed to save")
                            Return False
                        End If
                    Case MessageBoxResult.Cancel
                        ExitMethod("User cancelled save changes dialog")
                        Return False
                End Select
            End If
        End If
        Try
            ' Only a document holding samples is closed; an exception from the editor here is
            ' swallowed.
            If _AxEditor.Editor.Position.TotalSamples > 0 Then _AxEditor.Editor.Close()
        Catch ex As Exception ' unable to close for already closed;
        End Try
        HasRecording = False
        ' The backup WAV belongs to the take being discarded, so it is deleted and IsAutoProcessed
        ' reset; otherwise an undo could paste old audio into the next recording.
        CleanupPreAutoProcessTempFile()
        IsAutoProcessed = False
        If _TemporaryPathOverride > "" Then
            Try
                ' Only the top level of the override folder is searched, and only files whose path
                ' from GetFiles contains "clipboard" in any letter case are deleted; with no
                ' override nothing is removed.
                For Each File1 As String In Directory.GetFiles(_TemporaryPathOverride, "*.*", SearchOption.TopDirectoryOnly)
                    If File1.IndexOf("clipboard", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        Try : File.Delete(File1) : Catch ex As Exception : End Try
                    End If
                Next
            Catch ex As Exception ' can ignore;
            End Try
        End If
        ' DoClearDetails is wrapped in a Func so Dispatcher.Invoke can run it synchronously on the
        ' application's dispatcher thread.
        Dim ClearPlayer As New Func(Of Boolean)(AddressOf DoClearDetails)
        ' The length is read after the editor was closed and before the new document is made.
        CheckAndUpdateTimes()
        ItemTitle = ""
        MediaId = Nothing
        Application.Current.Dispatcher.Invoke(ClearPlayer)
        Try
            ' A focus failure on the title box is ignored; the editor host, when visible, is
            ' focused after it and so ends up with focus.
            trItemTitleTextBox.Focus()
        Catch ex As Exception
        End Try
        Try
            If _EditorHost.Visibility = Visibility.Visible Then _EditorHost.Focus()
        Catch ex As Exception
            If _EditorHost.Visibility = Visibility.Visible Then _EditorHost.Focus()
        End Try
        ' Must follow the title and id reset above, since those setters mark the item edited.
        ClearEdits()
        UpdateButtons()
        ExitMethod()
        Return True
    End Function
    ''' <summary>
    ''' Creates the new empty editor document with the sample rate and channels of a copy of the
    ''' database's primary audio format, resets both scales to type 2 and hides any progress bar.
    ''' </summary>
    Private Function DoClearDetails() As Boolean
        Using New WaitCursor()
            With _AxEditor
                Append("Setting Display Scale")
                .Editor.ScaleX.Type = 2
                .Editor.ScaleY.Type = 2
                Dim AudioFormat1 As New AudioFormat
                AudioFormat1.CopyFrom(My.Application.MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat)
                .Editor.[New](AudioFormat1.SampleRate, AudioFormat1.Channels)
                UpdateButtons()
                HideProgressBar()
            End With
        End Using
        Return True
    End Function
#End Region
#Region "CopyAudioFiles"
    ''' <summary>
    ''' Declared WithEvents so the handlers below drive the progress bar during opus decode, opus
    ''' encode and extro search; a new copier is assigned per job and the field is set back to
    ''' Nothing afterwards.
    ''' </summary>
    Private WithEvents _CopyAudioFile As CopyAudioFileNAudio
    Private Sub _CopyAudio_AddAudioEnd() Handles _CopyAudioFile.AddAudioEndEvent
        ' At the end of an add pass the bar is shown again with an empty caption, which
        ' DisplayProgressBar turns into GeneralResources.UpdatingText.
        DisplayProgressBar("")
    End Sub
    Private Sub _CopyAudioFile_AddAudioProgress(sender As Object, e As CopyAudioFileBase.ProgressCancelEventArgs) Handles _CopyAudioFile.AddAudioProgressEvent
        ' Scan and add progress both write their percentage into the current progress action.
        Progress.CurrentActionProgress = e.ProgressPercentage
    End Sub
    Private Sub _CopyAudioFile_AddAudioStart(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles _CopyAudioFile.AddAudioStartEvent
        DisplayProgressBar(_CopyAudioFile.CopyDescription)
    End Sub
    Private Sub _CopyAudioFile_ScanAudioProgress(sender As Object, e As CopyAudioFileBase.ProgressCancelEventArgs) Handles _CopyAudioFile.ScanAudioProgressEvent
        Progress.CurrentActionProgress = e.ProgressPercentage
    End Sub
    Private Sub _CopyAudio_ScanAudioStart(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles _CopyAudioFile.ScanAudioStartEvent
        ' Scan passes show the copier's description inside the ValueScanParenthesesText format.
        DisplayProgressBar(String.Format(PlayoutStringResources.ValueScanParenthesesText, _CopyAudioFile.CopyDescription))
    End Sub
#End Region
#Region "SaveMediaItem"
    ''' <summary>
    ''' Save the media item details to the database; returns true if the save succeeded, false if it failed (need to check which);
    ''' </summary>
    Public Property SaveMediaItemCommand As DelegateCommand = New DelegateCommand(Sub() SaveMediaItem(), AddressOf CanSaveMediaItem)
    ''' <summary>
    ''' Saving is offered only when not loading, with the editor stopped and the item edited.
    ''' </summary>
    Private Function CanSaveMediaItem() As Boolean
        If _IsLoading Then Return False
        If _AxEditor Is Nothing Then Return False
        If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.stopped Then Return False
        Return _IsEdited
    End Function
    Private _IsSaving As Boolean = False
    ''' <summary>
    ''' Builds a MediaItem from the current take and writes it to the database: it picks a valid
    ''' Media Id, checks edit rights, encodes the editor audio into the item's file in the primary
    ''' format, sets lengths and an optional extro, then writes, logs, notifies and clears the form.
    ''' False means nothing was written; _IsSaving blocks a second save while one is running.
    ''' </summary>
    Private Function SaveMediaItem() As Boolean ' save changes to detail;
        If MyriadDatabase Is Nothing Then Return False
        Dim MediaItem1 As New MediaItem
        ' An unset or invalid Media Id is replaced by the next free personal id; when none is free
        ' the save stops here.
        If Not (_MediaId.HasValue AndAlso MyriadDatabase.Media.IsMediaIdValid(_MediaId.Value)) Then
            If FindNextEmptyMediaId() = False Then Return False
        End If
        With MediaItem1
            .MediaId = CInt(_MediaId.Value)
            ' A permission failure is shown to the user and logged to history as EditingFailed
            ' before returning.
            If Not CanEditMediaItem(.MediaId, _CurrentUser) Then
                MessageBox.Show(String.Format(PlayoutStringResources.YouDoNotHaveCorrectPermissionsToSaveToMediaIdText, ToInvariantString(.MediaId)), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                _MyriadDatabase.Media.LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.EditingFailed, .MediaId, "", DatabaseResources.DoesNotHaveWritePermissionsToTheMediaItem, Directory6.DirectoryEventStatusEnum.error)
                Return False
            End If
            ' The item always takes a copy of the database's primary audio format, so the saved
            ' file follows database settings rather than the recording's own format.
            .AudioFormat = MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat.GetCopy
            ' An empty title is replaced with a timestamped default through the ItemTitle setter.
            If ItemTitle = "" Then ItemTitle = GetNewTitle()
            .ItemTitle = ItemTitle
        End With
        ' Set here and cleared on the error returns below, on the opus rethrow and at the end of a
        ' successful save.
        If _IsSaving Then
            Return False
        Else
            _IsSaving = True
        End If
        With MediaItem1
            Using New WaitCursor()
                ' The file name is derived from the id and format type only for media content
                ' without a location yet.
                Dim MediaType As MediaContentTypesEnum = MediaItem1.ContentType
                If MediaType = MediaContentTypesEnum.media AndAlso .MediaLocation = "" Then
                    .MediaLocation = _MyriadDatabase.Media.GetItemFilename(.MediaId, .AudioFormat.FormatType)
                End If
                ' Audio is only written when there are edits and the editor holds samples; And
                ' evaluates both sides.
                If _IsEdited And _AxEditor.Editor.Position.TotalSamples > 0 Then

                    DisplayProgressBar(PlayoutStringResources.SavingItemEllipsisText)
                    Using New WaitCursor()
                        ' check if any operations;
                        If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.stopped Then
                            _AxEditor.Stop()
                        End If
                        ' Markers are removed by index from the highest down to 1, so each Num set
                        ' still points at an existing marker after the previous deletion.
                        For I As Integer = _AxEditor.Editor.Markers.Count To 1 Step -1
                            _AxEditor.Editor.Markers.Num = I
                            _AxEditor.Editor.Markers.Delete()
                        Next
                        ' Extra file information is not written into the saved audio.
                        _AxEditor.Editor.FileInfo.SaveExtraInfoEnabled = False
                        Select Case .AudioFormat.FormatType
                            Case AudioFormat.FormatTypeEnum.wav
                                ' PCM WAV is written as 16-bit at the item's rate and channels;
                                ' any other WAV tag is copied from a throwaway sample file created
                                ' in the target format and deleted straight after.
                                If .AudioFormat.WavFormatTag = AudioFormat.WavFormatTagsEnum.PCM Then
                                    _AxEditor.Editor.FileFormat.SetFormatPCM(.AudioFormat.SampleRate, .AudioFormat.Channels, CType(16, BitsPerSampleConstants))
                                Else
                                    Dim SampleFile As String = GetTempFilename("wav")
                                    MultimediaMethods.CreateAudioFile(SampleFile, .AudioFormat, False)
                                    _AxEditor.Editor.FileFormat.SetFormatLikeSample(SampleFile)
                                    Try : File.Delete(SampleFile) : Catch ex As Exception : End Try
                                End If
                                ' Each branch passes its own numeric format type to Save, paired
                                ' with the format it set just before.
                                _AxEditor.Editor.Save(.MediaLocation, False, CType(1, FormatTypeConstants))
                            Case AudioFormat.FormatTypeEnum.mp3
                                Dim LameEnc As New AudioEditor2LameEnc
                                ' MP3 goes through a LAME encoder object set to the item's bit
                                ' rate, channels and sample rate.
                                LameEnc.Bitrate = CType(.AudioFormat.BitRate, BitrateConstants)
                                LameEnc.Channels = .AudioFormat.Channels
                                LameEnc.Frequency = .AudioFormat.SampleRate
                                _AxEditor.Editor.FileFormat.SetFormatMP3Ex(LameEnc)
                                _AxEditor.Editor.Save(.MediaLocation, False, CType(2, FormatTypeConstants))
                            Case AudioFormat.FormatTypeEnum.mp2
                                _AxEditor.Editor.FileFormat.SetFormatMP2(.AudioFormat.SampleRate, CType(.AudioFormat.BitRate, BitrateConstants), .AudioFormat.Channels)
                                _AxEditor.Editor.Save(.MediaLocation, False, CType(12, FormatTypeConstants))
                            Case AudioFormat.FormatTypeEnum.ogg
                                _AxEditor.Editor.FileFormat.SetFormatOggVorbis(.AudioFormat.SampleRate, .AudioFormat.Channels, CType(.AudioFormat.BitRate, BitrateConstants), CType(0, BitrateConstants), CType(0, BitrateConstants), CShort(-1))
                                _AxEditor.Editor.Save(.MediaLocation, False, CType(6, FormatTypeConstants))
                            Case AudioFormat.FormatTypeEnum.opus
                                ' Opus is written in two passes. The editor first saves 16-bit PCM
                                ' WAV to a temp file. NAudio then encodes that file at 48 kHz,
                                ' with the item's channels and bit rate, into the media location.
                                ' The progress bar is hidden even when encoding throws. A failed
                                ' encode is reported and saves nothing to the database.
                                Dim Wav1 As String = GetTempFilename(_TemporaryPathOverride, "wav")
                                _AxEditor.Editor.FileFormat.SetFormatPCM(.AudioFormat.SampleRate, .AudioFormat.Channels, CType(16, BitsPerSampleConstants))
                                _AxEditor.Editor.Save(Wav1, False, CType(1, FormatTypeConstants))
                                DisplayProgressBar(PlayoutStringResources.CompressingToOpusEllipsisText)
                                Try
                                    _CopyAudioFile = New CopyAudioFileNAudio
                                    Dim Params As New CopyAudioFileParams With {
                                        .DestinationFormat = New AudioFormat(AudioFormat.FormatTypeEnum.opus, AudioFormat.SamplerateEnum.rate48000, MediaItem1.AudioFormat.Channels, CType(MediaItem1.AudioFormat.BitRate, AudioFormat.BitRateEnum))
                                    }

                                    If _CopyAudioFile.CopyAudioFile(Wav1, .MediaLocation, Params, False) <> CopyResultEnum.success Then
                                        _IsSaving = False
                                        ReportError(String.Format(PlayoutStringResources.SavingTheMediaItemValueErrorText, MediaItem1.ToString()), Nothing, False)
                                        Return False
                                    End If
                                Catch ex As Exception
                                    _IsSaving = False
                                    ' The exception reaches the caller with the save guard already
                                    ' released.
                                    Throw
                                Finally
                                    _CopyAudioFile = Nothing
                                    HideProgressBar()
                                End Try
                                ' The intermediate WAV is deleted here, after a successful encode;
                                ' the failure paths above return or rethrow before this line.
                                Try : DFSDelete(Wav1) : Catch ex As Exception : End Try
                        End Select
                        ' When peak files are enabled one is built for the saved file; a progress
                        ' action is added only if a Progress object exists, otherwise Nothing is
                        ' passed.
                        If _MyriadDatabase.DatabaseSettings.Media.PeakFilesEnabled Then
                            Dim ProgressItem As ProgressItem = Nothing
                            If Progress IsNot Nothing Then
                                ProgressItem = New ProgressItem(PlayoutStringResources.ScanningRecordingText)
                                Progress.AddAction(ProgressItem)
                            End If
                            _MyriadDatabase.Media.CreatePeakFile(MediaItem1, ProgressItem, True, False)
                        End If
                    End Using
                End If
                ' An empty editor means the item has no audio, so any file already at its location
                ' is deleted, through DFSDelete when DFS compatibility is on; errors are ignored.
                If _AxEditor.Editor.Position.TotalSamples = 0 Then
                    If GetFileLength(.MediaLocation) >= 0 Then
                        Try
                            If DbCoreShared.UseDFSCompatibility Then
                                DFSDelete(.MediaLocation)
                            Else
                                IO.File.Delete(.MediaLocation)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
                ' Lengths come from the editor: the media runs from zero to the total, the intro
                ' is empty and the extro starts as a zero-length span at the end. For example a
                ' 2:30 take gets MediaLength 0 to 2:30 and Extro 2:30 to 2:30.
                .TotalLength = _AxEditor.GetTotalLength()
                .MediaLength.SetStartAndEnd(TimeSpan.Zero, .TotalLength)
                .Extro.SetStartAndEnd(.MediaLength.End, .MediaLength.End)
                .Intro.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                ' Auto-extro scans the saved file with the database's extro threshold; only a
                ' positive result moves the extro start, e.g. a result of 2:21 on a 2:30 take
                ' gives Extro 2:21 to 2:30, after which CheckTimings runs.
                If _AutoProcessSettings.AutoExtro Then
                    Dim ExtroThresholdDb As Single = _MyriadDatabase.DatabaseSettings.Media.AutoExtroThresholddB
                    Dim Extro1 As TimeSpan
                    _CopyAudioFile = New CopyAudioFileNAudio
                    With _CopyAudioFile
                        .CopyDescription = PlayoutStringResources.FindingExtroEllipsisText
                        If .AutoFindExtroBydB(MediaItem1.MediaLocation, MediaItem1.MediaLength.End, ExtroThresholdDb, Nothing, Extro1) = CopyResultEnum.success Then
                            If Extro1 > TimeSpan.Zero Then
                                MediaItem1.Extro.SetStartAndEnd(Extro1, MediaItem1.MediaLength.End)
                                MediaItem1.CheckTimings()
                            End If
                        End If
                    End With
                    HideProgressBar()
                    _CopyAudioFile.Dispose()
                    _CopyAudioFile = Nothing
                End If
                ' Sends the saved length in milliseconds as recordingDuration; a 2:30 take reports
                ' 150000.
                Dim dd As New Dictionary(Of String, Double)
                dd("recordingDuration") = MediaItem1.TotalLength.TotalMilliseconds
                MetricsWatcher.TrackEvent("SaveMediaItem", Nothing, dd)
                ' The item is written with all additional info and last-modified dates; a False
                ' return releases the guard, reports the error and leaves the form as it was.
                Dim Flag1 As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.IncludeLastModifiedDates
                If Not _MyriadDatabase.Media.WriteItem(MediaItem1, MediaItemAdditionalInfoEnum.AllInfo, Flag1) Then
                    ' problem with writing to the database;
                    _IsSaving = False
                    ReportError(String.Format(PlayoutStringResources.SavingTheMediaItemValueErrorText, MediaItem1.ToString()), Nothing, False)
                    Return False
                End If
            End Using
        End With
        ' Recorded as the user's most recent new media item.
        If CurrentUser IsNot Nothing Then
            With CurrentUser.Preferences.MediaItems
                .MostRecentNewMediaItemId = MediaItem1.MediaId
            End With
        End If
        ' Success is logged to history as MediaDetailsEdited before the notification carrying the
        ' new Media Id goes out.
        _MyriadDatabase.Media.LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.MediaDetailsEdited, MediaItem1.MediaId, "", "", Directory6.DirectoryEventStatusEnum.success)
        ' send event as recording was saved;
        RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.Quickrecorder, New RecordingSavedNotificationMessage(MediaItem1.MediaId)))
        ' Edits are cleared before ClearDetails so it neither prompts nor calls SaveMediaItem
        ' again; _IsSaving is released only after the form is cleared.
        ClearEdits()
        ClearDetails(DetailsFlagsEnum.New)
        _IsSaving = False
        Return True
    End Function
    ''' <summary>
    ''' Skips the update when IsNumberNear finds the new percentage near the last one with a
    ''' tolerance of 0; otherwise stores it, writes it to the progress action and refreshes the bar.
    ''' </summary>
    Private Sub OpusProgressHandler(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        If e Is Nothing Then Return
        If Not IsNumberNear(e.ProgressPercentage, CInt(_LastProgressPercent), 0) Then
            _LastProgressPercent = e.ProgressPercentage
            If _Progress IsNot Nothing Then _Progress.CurrentActionProgress = e.ProgressPercentage
            Refresh(ProgressProgressBar)
        End If
    End Sub
#End Region
#Region "Progress"
    ''' <summary>
    ''' holds the last progress percent sent by the Opus encoder;
    ''' </summary>
    Dim _LastProgressPercent As Double = 0
    ''' <summary>
    ''' Holds the Progress Class;
    ''' </summary>
    Private WithEvents _Progress As New ProgressClass
    ''' <summary>
    ''' Repaints the progress bar only when IsNumberNear, with tolerance 0.5, finds the value away
    ''' from the last one; both progress handlers share _LastProgressPercent.
    ''' </summary>
    Private Sub _Progress_CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressClass.ProgressChangedEventArgs) Handles _Progress.CurrentProgressChangedEvent
        If e Is Nothing Then Return
        If Not IsNumberNear(e.NewValue, _LastProgressPercent, 0.5) Then
            _LastProgressPercent = e.NewValue
            Refresh(ProgressProgressBar)
        End If
    End Sub
    Public Property Progress As ProgressClass
        Get
            Return _Progress
        End Get
        Private Set(value As ProgressClass)
            If _Progress Is Nothing OrElse (Not _Progress.Equals(value)) Then
                _Progress = value
                NotifyPropertyChanged(NameOf(Progress))
            End If
        End Set
    End Property
    Public Property ProgressVisible As Boolean
        Get
            Return _ProgressVisible
        End Get
        Private Set(value As Boolean)
            ' Changing visibility forces a synchronous layout pass with UpdateLayout so the bar's
            ' space is added or removed right away.
            If Not _ProgressVisible.Equals(value) Then
                _ProgressVisible = value
                NotifyPropertyChanged(NameOf(ProgressVisible))
                UpdateLayout()
            End If
        End Set
    End Property
    Private _ProgressVisible As Boolean
    ''' <summary>
    ''' Each display restarts the action at 0 percent; an empty caption falls back to
    ''' GeneralResources.UpdatingText.
    ''' </summary>
    Private Sub DisplayProgressBar(progressCaption As String)
        If progressCaption = "" Then progressCaption = GeneralResources.UpdatingText
        Progress.CurrentActionProgress = 0
        Progress.CurrentActionCaption = progressCaption
        ProgressVisible = True
    End Sub
    ''' <summary>
    ''' Hiding also resets percent and caption, so the next DisplayProgressBar starts clean.
    ''' </summary>
    Private Sub HideProgressBar()
        ProgressVisible = False
        Progress.CurrentActionProgress = 0
        Progress.CurrentActionCaption = ""
    End Sub
#End Region
#Region "DisplaySettings"
    Public Property DisplaySettingsCommand As DelegateCommand = New DelegateCommand(Sub() DisplaySettings(), AddressOf CanDisplaySettings)
    ''' <summary>
    ''' Settings may be changed only while the editor is stopped.
    ''' </summary>
    Private Function CanDisplaySettings() As Boolean
        If _AxEditor Is Nothing Then Return False
        If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.stopped Then Return False
        Return True
    End Function
    ''' <summary>
    ''' The window receives this view and the current settings object.
    ''' </summary>
    Private Sub DisplaySettings()
        Dim Window1 As New QuickRecorderSettingsWindow
        Window1.DisplaySettings(Me, _AutoProcessSettings)
    End Sub
#End Region
#Region "SmoothEdit"
    ''' <summary>
    ''' attempts to open the Audio Editor to edit;
    ''' </summary>
    Public Property SmoothEditCommand As DelegateCommand = New DelegateCommand(Sub() DoSmoothEditAction(), AddressOf CanDoSmoothEditAction)
    ''' <summary>
    ''' Enabled only when stopped and holding audio of positive length.
    ''' </summary>
    Private Function CanDoSmoothEditAction() As Boolean
        If _AxEditor Is Nothing Then Return False
        If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.stopped Then Return False
        Return _AxEditor.GetTotalLength > TimeSpan.Zero
    End Function
    ''' <summary>
    ''' Hands the item to the editor tile through EditItem: an id comes from MediaId or is found,
    ''' edits are saved first, and the event carries the id. The id is captured before saving
    ''' because a successful save ends in ClearDetails, which sets MediaId to Nothing. A failed save
    ''' raises no event.
    ''' </summary>
    Private Sub DoSmoothEditAction()
        If MediaId.HasValue OrElse FindNextEmptyMediaId() Then
            Dim Media_Id As Integer = MediaId.Value
            If _IsEdited AndAlso (Not SaveMediaItem()) Then Return
            RaiseEvent EditItem(Me, New IViewTileEditable.EditMediaIdEventArgs(Media_Id))
        End If
    End Sub
#End Region
#Region "Audio Editor"
    Private WithEvents _EditorHost As Forms.Integration.WindowsFormsHost
    Private WithEvents _AxEditor As PSQAudioEditorAx
    ''' <summary>
    ''' Editor block operations report percent complete; the bar is shown with the default caption
    ''' when hidden.
    ''' </summary>
    Private Sub _AxEditor_BlockOperation(sender As Object, e As AxPSqAUDIOEDITOR2Lib._IAudioEditor2Events_BlockOperationEvent) Handles _AxEditor.BlockOperation
        If Not _ProgressVisible Then DisplayProgressBar("")
        Progress.CurrentActionProgress = e.percent
    End Sub
    ''' <summary>
    ''' Double-click zooms out to the whole waveform and drops the selection.
    ''' </summary>
    Private Sub _AxEditor_EditorDoubleClick(sender As Object, e As EventArgs) Handles _AxEditor.EditorDoubleClick
        With _AxEditor.Editor
            .ZoomFull()
            .Position.Selected = False
        End With
    End Sub
    Dim _ProcessingEndOperation As Boolean
    Private Sub _AxEditor_EndOperation(sender As Object, e As EventArgs) Handles _AxEditor.EndOperation
        ' _ProcessingEndOperation stops re-entry if EndOperation is raised again while this
        ' handler is still running.
        If _ProcessingEndOperation Then Return
        _ProcessingEndOperation = True
        HideProgressBar()
        CheckAndUpdateTimes()
        UpdateButtons()
        _ProcessingEndOperation = False
    End Sub
    Private Sub _AxEditor_EndPlay(sender As Object, e As EventArgs) Handles _AxEditor.EndPlay
        ' When playback ends the meters drop to zero and the transport reads Stopped, so
        ' PlayStopToggle starts playback again next time.
        CurrentLevels = New LevelsStructure(0, 0)
        TransportStatus = QuickRecorderTransportStatusEnum.Stopped
        UpdateButtons()
    End Sub
    Private Sub _AxEditor_VUMeter(sender As Object, e As AxPSqAUDIOEDITOR2Lib._IAudioEditor2Events_MeterEvent) Handles _AxEditor.VUMeter
        With _AxEditor
            ' While stopped the incoming levels are zeroed before conversion.
            If .Status = PSQAudioEditorAx.PSQAudioEditorStatus.stopped Then
                e.levelLeft = 0
                e.levelRight = 0
            End If
            ' Each channel becomes a percentage of 32768 through 10^(level/20): a level of 90.31
            ' gives about 32768, i.e. 100, and 70.31 gives about 3277, i.e. 10. A zeroed level
            ' gives 100/32768, about 0.003.
            Dim Left As Double = 100 * ((10 ^ (e.levelLeft / 20)) / 32768)
            Dim Right As Double = 100 * ((10 ^ (e.levelRight / 20)) / 32768)
            Dim Levels1 As New LevelsStructure(Left, Right)
            CurrentLevels = Levels1
            ' During recording every meter event also refreshes TotalLength, so the length display
            ' grows with the take.
            If .Status = PSQAudioEditorAx.PSQAudioEditorStatus.recording Then CheckAndUpdateTimes()
        End With
    End Sub
    Private _CurrentLevels As LevelsStructure
    Public Property CurrentLevels As LevelsStructure
        Get
            Return _CurrentLevels
        End Get
        Set(value As LevelsStructure)
            If Not _CurrentLevels.Equals(value) Then
                _CurrentLevels = value
                NotifyPropertyChanged(NameOf(CurrentLevels))
            End If
        End Set
    End Property
#End Region
    Private _TransportStatus As QuickRecorderTransportStatusEnum
    ''' <summary>
    ''' Tracked apart from the editor's own Status; PlayStopToggle branches on this value, while the
    ''' CanExecute checks read the editor's Status or sample count instead.
    ''' </summary>
    Public Property TransportStatus As QuickRecorderTransportStatusEnum
        Get
            Return _TransportStatus
        End Get
        Private Set(value As QuickRecorderTransportStatusEnum)
            If Not _TransportStatus.Equals(value) Then
                _TransportStatus = value
                NotifyPropertyChanged(NameOf(TransportStatus))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Plays or pauses the record;
    ''' </summary>
    Public Property PlayPauseCommand As DelegateCommand = New DelegateCommand(Sub() PlayPauseToggle(), AddressOf CanPlayPauseSeek)
    ''' <summary>
    ''' Play, pause and play/stop are enabled whenever the editor holds samples, whatever its
    ''' status.
    ''' </summary>
    Private Function CanPlayPauseSeek() As Boolean
        If _AxEditor Is Nothing Then Return False
        Return _AxEditor.Editor.Position.TotalSamples > 0
    End Function
    Private Sub PlayPauseToggle()
        With _AxEditor.Editor.Position
            ' Play, pause and continue work wherever the cursor is, also in the last ten seconds
            ' of audio and in a clip shorter than that.
            If .TotalSamples > 0 Then
                Select Case _AxEditor.Status
                    Case PSQAudioEditorAx.PSQAudioEditorStatus.playing
                        ' A failed pause or continue is ignored and leaves TransportStatus as it
                        ' was, because the status is assigned only after the call returns.
                        Try
                            _AxEditor.Pause()
                            TransportStatus = QuickRecorderTransportStatusEnum.Paused
                        Catch ex As Exception
                        End Try
                    Case PSQAudioEditorAx.PSQAudioEditorStatus.paused
                        Try
                            _AxEditor.Continue()
                            TransportStatus = QuickRecorderTransportStatusEnum.Playing
                        Catch ex As Exception
                        End Try
                    Case Else
                        ' From stopped, a cursor at or past the end restarts at sample 0,
                        ' otherwise playback begins at the selection start; e.g. with 480000
                        ' samples and the cursor at 480000 playback starts at 0.
                        If .CurrentPosition >= .TotalSamples Then
                            .CurrentPosition = 0
                        Else
                            .CurrentPosition = .StartSelect
                        End If
                        Try
                            _AxEditor.Play(CType(1, PlayTypeConstants))
                            TransportStatus = QuickRecorderTransportStatusEnum.Playing
                        Catch ex As Exception
                        End Try
                End Select
                UpdateButtons()
                Try
                    _AxEditor.Focus()
                Catch ex As Exception
                End Try
            End If
        End With
    End Sub

    Public Property StopPlaybackCommand As DelegateCommand = New DelegateCommand(Sub() StopPlayback(), AddressOf CanStopPlayback)
    ''' <summary>
    ''' Stop is offered during playback, pause or recording; a stopped or other status disables it.
    ''' </summary>
    Private Function CanStopPlayback() As Boolean
        If _AxEditor Is Nothing Then Return False
        With _AxEditor.Editor
            Select Case _AxEditor.Status
                Case PSQAudioEditorAx.PSQAudioEditorStatus.playing, PSQAudioEditorAx.PSQAudioEditorStatus.paused
                    If .Position.TotalSamples < 0 Then
                        Return False
                    End If
                    Return True
                Case PSQAudioEditorAx.PSQAudioEditorStatus.recording
                    Return True
                Case Else
                    Return False
            End Select
        End With
    End Function
    Private Sub StopPlayback()

        ' The status is captured before stopping because afterwards it reads stopped; only a
        ' stopped recording needs its length refreshed.
        Dim Status As PSQAudioEditorAx.PSQAudioEditorStatus = _AxEditor.Status
        _AxEditor.Stop()
        TransportStatus = QuickRecorderTransportStatusEnum.Stopped
        If Status = PSQAudioEditorAx.PSQAudioEditorStatus.recording Then CheckAndUpdateTimes()
        UpdateButtons()
        Try
            _AxEditor.Focus()
        Catch ex As Exception
        End Try
    End Sub
    Public Property PlayStopCommand As DelegateCommand = New DelegateCommand(Sub() PlayStopToggle(), AddressOf CanPlayPauseSeek)
    ''' <summary>
    ''' Stopped or Paused hand over to PlayPauseToggle, which plays or continues; Playing stops;
    ''' Recording does nothing, so this command cannot end a recording.
    ''' </summary>
    Private Sub PlayStopToggle()
        Select Case _TransportStatus
            Case QuickRecorderTransportStatusEnum.Stopped, QuickRecorderTransportStatusEnum.Paused
                PlayPauseToggle()
            Case QuickRecorderTransportStatusEnum.Playing
                StopPlayback()
            Case QuickRecorderTransportStatusEnum.Recording
        End Select
    End Sub
    Public Property PrimaryActionCommand As DelegateCommand = New DelegateCommand(Sub() DoPrimaryAction(), AddressOf CanDoPrimaryAction)
    ''' <summary>
    ''' When not loading, enabled for playing, paused, recording and stopped editors; any other
    ''' status disables it.
    ''' </summary>
    Private Function CanDoPrimaryAction() As Boolean
        If _IsLoading Then Return False
        If _AxEditor Is Nothing Then Return False
        Select Case _AxEditor.Status
            Case PSQAudioEditorAx.PSQAudioEditorStatus.playing, PSQAudioEditorAx.PSQAudioEditorStatus.paused
                Return True
            Case PSQAudioEditorAx.PSQAudioEditorStatus.recording
                Return True
            Case PSQAudioEditorAx.PSQAudioEditorStatus.stopped
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' One button drives the recorder: stopped with a take plays it, stopped without one starts
    ''' recording, playing stops playback, recording stops the recording and refreshes the length. A
    ''' paused editor matches no case, so only the focus step runs.
    ''' </summary>
    Private Sub DoPrimaryAction()
        Select Case _AxEditor.Status
            Case PSQAudioEditorAx.PSQAudioEditorStatus.stopped
                If HasRecording Then
                    PlayStopToggle()
                Else
                    Dim SilenceLevel As Short = 0
                    If SilenceLevel > 0 Then
                        With _AxEditor.Editor.Recorder
                            .AccuEnabled = True
                            .AccuAttackTime = 10
                            .AccuAttackLevel = CInt(ToRange(MultimediaApi.ConvertPercentageToDecibels(SilenceLevel), -92, 0))
                            .AccuReleaseLevel = -92
                            .AccuReleaseTime = 86400000
                        End With
                    Else
                        _AxEditor.Editor.Recorder.AccuEnabled = False
                    End If
                    ' On a successful start a blank title box gets a timestamped title, the
                    ' transport shows Recording and the take counts as edited; a soundcard failure
                    ' is reported and leaves those flags unchanged.
                    Try
                        _AxEditor.Editor.Record(CType(1, RecordTypeConstants))
                        If trItemTitleTextBox.Text = "" Then trItemTitleTextBox.Text = GetNewTitle()
                        TransportStatus = QuickRecorderTransportStatusEnum.Recording
                        HasRecording = True
                        SetAudioEdited()
                        UpdateButtons()
                    Catch ex As Exception
                        ReportError(PlayoutStringResources.StartingRecordingBecauseOfAProblemWithSoundcardErrorText, ex, False)
                    End Try
                End If
            Case PSQAudioEditorAx.PSQAudioEditorStatus.playing
                PlayStopToggle()
            Case PSQAudioEditorAx.PSQAudioEditorStatus.recording
                Try
                    ' A failing Stop is ignored; the transport is still set to Stopped and the
                    ' length read.
                    _AxEditor.Stop()
                Catch ex As Exception
                End Try
                TransportStatus = QuickRecorderTransportStatusEnum.Stopped
                CheckAndUpdateTimes()
                UpdateButtons()
        End Select
        Try
            _AxEditor.Focus()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Queues a re-query of eight commands' CanExecute on the view's dispatcher with InvokeAsync
    ''' and returns without waiting; PlayStopCommand is not in the list, though it shares
    ''' CanPlayPauseSeek with PlayPauseCommand.
    ''' </summary>
    Public Sub UpdateButtons()
        Dim Status As PSQAudioEditorAx.PSQAudioEditorStatus = _AxEditor.Status
        Try
            If Dispatcher Is Nothing Then Return
            Dispatcher.InvokeAsync(Sub()
                                       NewItemCommand.RaiseCanExecuteChanged()
                                       AutoProcessRecordingCommand.RaiseCanExecuteChanged()
                                       SaveMediaItemCommand.RaiseCanExecuteChanged()
                                       SmoothEditCommand.RaiseCanExecuteChanged()
                                       DisplaySettingsCommand.RaiseCanExecuteChanged()
                                       PlayPauseCommand.RaiseCanExecuteChanged()
                                       StopPlaybackCommand.RaiseCanExecuteChanged()
                                       PrimaryActionCommand.RaiseCanExecuteChanged()
                                   End Sub)
        Catch ex As Exception
        End Try
    End Sub
#Region "Auto Process Recording"
    ''' <summary>
    ''' Holds the auto-process options used by this view, the settings window and the user's
    ''' preferences; every switch defaults to on, with trim thresholds of -45 and -55 dB, a -4 dB
    ''' normalise level and compressor values 15, 80 and 100.
    ''' </summary>
    Public Class AutoProcessParams
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
        End Sub
        Public Sub New()
        End Sub
        Public Property AutoTop As Boolean
            Get
                Return _AutoTop
            End Get
            Set(value As Boolean)
                If Not _AutoTop.Equals(value) Then
                    _AutoTop = value
                    ' Turning either trim option on, or changing one while the other is on, forces
                    ' Normalise on; e.g. AutoTop false with AutoTail true still sets Normalise
                    ' True. Turning both off leaves Normalise as it was.
                    If AutoTop Or AutoTail Then Normalise = True
                    NotifyPropertyChanged(NameOf(AutoTop))
                End If
            End Set
        End Property
        Dim _AutoTop As Boolean = True
        Public Property AutoTopThresholdDb As Single
            Get
                Return _AutoTopThresholdDb
            End Get
            Set(value As Single)
                If Not _AutoTopThresholdDb.Equals(value) Then
                    _AutoTopThresholdDb = value
                    NotifyPropertyChanged(NameOf(AutoTopThresholdDb))
                End If
            End Set
        End Property
        Dim _AutoTopThresholdDb As Single = -45
        Public Property AutoTail As Boolean
            Get
                Return _AutoTail
            End Get
            Set(value As Boolean)
                If Not _AutoTail.Equals(value) Then
                    _AutoTail = value
                    If AutoTop Or AutoTail Then Normalise = True
                    NotifyPropertyChanged(NameOf(AutoTail))
                End If
            End Set
        End Property
        Dim _AutoTail As Boolean = True
        Public Property AutoTailThresholdDb As Single
            Get
                Return _AutoTailThresholdDb
            End Get
            Set(value As Single)
                If Not _AutoTailThresholdDb.Equals(value) Then
                    _AutoTailThresholdDb = value
                    NotifyPropertyChanged(NameOf(AutoTailThresholdDb))
                End If
            End Set
        End Property
        Dim _AutoTailThresholdDb As Single = -55
        Public Property Normalise As Boolean
            Get
                Return _Normalise
            End Get
            Set(value As Boolean)
                If Not _Normalise.Equals(value) Then
                    _Normalise = value
                    NotifyPropertyChanged(NameOf(Normalise))
                End If
            End Set
        End Property
        Dim _Normalise As Boolean = True
        Public Property NormaliseLeveldB As Double
            Get
                Return _NormaliseLeveldB
            End Get
            Set(value As Double)
                If Not _NormaliseLeveldB.Equals(value) Then
                    _NormaliseLeveldB = value
                    NotifyPropertyChanged(NameOf(NormaliseLeveldB))
                End If
            End Set
        End Property
        Dim _NormaliseLeveldB As Double = -4
        Public Property Compand As Boolean
            Get
                Return _Compand
            End Get
            Set(value As Boolean)
                If Not _Compand.Equals(value) Then
                    _Compand = value
                    NotifyPropertyChanged(NameOf(Compand))
                End If
            End Set
        End Property
        Dim _Compand As Boolean = True
        ''' <summary>
        ''' Compressor values are plain fields without change notification; CompressThreshold is
        ''' turned into dB by PercentToDB, while CompressPercent and CompressAttackMs go straight to
        ''' the compressor.
        ''' </summary>
        Public CompressThreshold As Integer = 15
        Public CompressPercent As Integer = 80
        Public CompressAttackMs As Integer = 100
        Public Property AutoExtro As Boolean
            Get
                Return _AutoExtro
            End Get
            Set(value As Boolean)
                If Not _AutoExtro.Equals(value) Then
                    _AutoExtro = value
                    NotifyPropertyChanged(NameOf(AutoExtro))
                End If
            End Set
        End Property
        Dim _AutoExtro As Boolean = True
    End Class
    ''' <summary>
    ''' CurrentUser and ProcessUserLoggingOut copy values into and out of whatever object this field
    ''' holds at the time.
    ''' </summary>
    Private _AutoProcessSettings As New AutoProcessParams
    Public Property AutoProcessSettings As AutoProcessParams
        Get
            Return _AutoProcessSettings
        End Get
        Set(value As AutoProcessParams)
            If _AutoProcessSettings Is Nothing OrElse (Not _AutoProcessSettings.Equals(value)) Then
                _AutoProcessSettings = value
                NotifyPropertyChanged(NameOf(AutoProcessSettings))
            End If
        End Set
    End Property
    ''' <summary>
    ''' True after AutoProcessRecording has run, which makes the next run an undo; ClearDetails
    ''' resets it.
    ''' </summary>
    Dim _IsAutoProcessed As Boolean
    Public Property IsAutoProcessed As Boolean
        Get
            Return _IsAutoProcessed
        End Get
        Set(value As Boolean)
            If Not _IsAutoProcessed.Equals(value) Then
                _IsAutoProcessed = value
                NotifyPropertyChanged(NameOf(IsAutoProcessed))
            End If
        End Set
    End Property
    Public Property AutoProcessRecordingCommand As DelegateCommand = New DelegateCommand(Sub() AutoProcessRecording(), AddressOf CanAutoProcessRecording)
    ''' <summary>
    ''' Disables the command while a run or undo is in progress.
    ''' </summary>
    Dim _AutoProcessingActive As Boolean = False
    ''' <summary>
    ''' Requires a stopped editor holding positive length and no run in progress.
    ''' </summary>
    Private Function CanAutoProcessRecording() As Boolean
        If _AxEditor Is Nothing Then Return False
        If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.stopped Then Return False
        If _AutoProcessingActive Then Return False
        Return _AxEditor.GetTotalLength > TimeSpan.Zero
    End Function
    Private Sub AutoProcessRecording()
        ' The same checks are repeated here, so a call while recording or during a run does
        ' nothing.
        If Not CanAutoProcessRecording() Then Return
        _AutoProcessingActive = True
        AutoProcessRecordingCommand.RaiseCanExecuteChanged()
        If _IsAutoProcessed Then
            ' process has been done already - undo it;
            With _AxEditor
                ' Undo replaces the whole document with the backup and deletes it. If the backup
                ' file is missing nothing is restored, yet the state still flips back to not
                ' processed and the take is marked edited.
                If File.Exists(_PreAutoProcessTempFilename) Then
                    DisplayProgressBar(PlayoutStringResources.UndoAutoProcessEllipsisText)
                    .SelectAll()
                    .Editor.DeleteSelect()
                    .Editor.PasteFromFile(_PreAutoProcessTempFilename)
                    CleanupPreAutoProcessTempFile()
                    HideProgressBar()
                End If
            End With
            IsAutoProcessed = False
            SetAudioEdited()
            _AutoProcessingActive = False
            AutoProcessRecordingCommand.RaiseCanExecuteChanged()
            MetricsWatcher.TrackEvent("UndoAutoProcessRecording")
        Else ' process needs to be done;
            Dim dd As New Dictionary(Of String, Double)
            Using New WaitCursor()
                DisplayProgressBar(PlayoutStringResources.AutoProcessingEllipsisText)
                ' Before any change the full take is saved as 16-bit PCM WAV at the editor's
                ' current rate and channels into GetAudioTempPath; this file is what an undo
                ' restores.
                _PreAutoProcessTempFilename = GetTempFilename(GetAudioTempPath, "WAV")
                _AxEditor.Editor.FileFormat.SetFormatPCM(_AxEditor.Editor.FileInfo.Frequency, _AxEditor.Editor.FileInfo.Channels, CType(16, BitsPerSampleConstants))
                _AxEditor.Editor.Save(_PreAutoProcessTempFilename, False, CType(1, FormatTypeConstants))
                With _AutoProcessSettings
                    Dim Trans1 As New PSqAUDIOTRANSFORM2Lib.AudioTransform2
                    ' Each stage runs only while more than 44 samples remain; the count is checked
                    ' again before the tail trim, compressor and final normalise because trimming
                    ' can shorten the take.
                    If _AxEditor.Editor.Position.TotalSamples > 44 Then
                        If .AutoTop Or .AutoTail Then
                            ' When trimming is on, the take is first normalised to
                            ' NormaliseLeveldB, -4 dB by default converted to a percentage, so the
                            ' dB trim thresholds apply to the normalised level.
                            If .Normalise Then
                                dd("NormaliseLeveldB") = .NormaliseLeveldB
                                DisplayProgressBar(PlayoutStringResources.NormalisingEllipsisText)
                                _AxEditor.SelectAll()
                                _AxEditor.Editor.Transform.Normalize(CSng(MultimediaApi.ConvertDecibelsToPercentage(.NormaliseLeveldB)), True)
                            End If
                        End If
                        If .AutoTop Then
                            dd("autoTopThresholdDb") = .AutoTopThresholdDb
                            DisplayProgressBar(PlayoutStringResources.AutoTopEllipsisText)
                            Dim ThresholdDb As Single = .AutoTopThresholdDb
                            _AxEditor.SelectAll()
                            ' Trims the whole selection with the AutoTop threshold, -45 dB by
                            ' default, passing trim mode 0; the tail below uses mode 1 with its
                            ' own threshold.
                            _AxEditor.Editor.Transform.Trim(ThresholdDb, 0, CType(0, TrimConstants))
                        End If
                    End If
                    If _AxEditor.Editor.Position.TotalSamples > 44 Then
                        If .AutoTail Then
                            dd("autoTailThresholdDb") = .AutoTailThresholdDb
                            DisplayProgressBar(PlayoutStringResources.AutoTailEllipsisText)
                            Dim ThresholdDb As Single = .AutoTailThresholdDb
                            _AxEditor.SelectAll()
                            _AxEditor.Editor.Transform.Trim(ThresholdDb, 0, CType(1, TrimConstants))
                        End If
                    End If
                    If _AxEditor.Editor.Position.TotalSamples > 44 Then
                        If .Compand Then
                            dd("compressThreshold") = .CompressThreshold
                            DisplayProgressBar(PlayoutStringResources.ProcessingEllipsisText)
                            _AxEditor.SelectAll()
                            ' The threshold is converted from percent to dB by an AudioTransform2
                            ' instance created only for that conversion; the percent and attack
                            ' values pass through unchanged.
                            _AxEditor.Editor.Transform.Compressor(Trans1.PercentToDB(.CompressThreshold), .CompressPercent, .CompressAttackMs)
                        End If
                    End If
                    If _AxEditor.Editor.Position.TotalSamples > 44 Then
                        ' A second normalise runs after compression when Normalise is on; its
                        ' metric entry overwrites the same key written by the first one.
                        If .Normalise Then
                            dd("NormaliseLeveldB") = .NormaliseLeveldB
                            DisplayProgressBar(PlayoutStringResources.NormalisingEllipsisText)
                            _AxEditor.SelectAll()
                            _AxEditor.Editor.Transform.Normalize(CSng(MultimediaApi.ConvertDecibelsToPercentage(.NormaliseLeveldB)), True)
                        End If
                    End If
                End With
                HideProgressBar()
            End Using
            ' The metrics event lists only the parameters of stages that ran; keys such as
            ' autoTopThresholdDb are absent when that stage was skipped.
            MetricsWatcher.TrackEvent("AutoProcessRecording", Nothing, dd)
            _AutoProcessingActive = False
            ' Marking the take as processed turns the next command into an undo, and the changed
            ' audio counts as an edit.
            IsAutoProcessed = True
            AutoProcessRecordingCommand.RaiseCanExecuteChanged()
            SetAudioEdited()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' returns a list of the ribbons on this ViewTile if applicable (can be more than one);
    ''' </summary>
    Public Function GetAllRibbonViews() As List(Of Telerik.Windows.Controls.RadRibbonView) Implements IViewRibbon.GetAllRibbonViews
        ' Returns the tile's single ribbon.
        Return New List(Of Telerik.Windows.Controls.RadRibbonView) From {trRibbonControl}
    End Function
End Class

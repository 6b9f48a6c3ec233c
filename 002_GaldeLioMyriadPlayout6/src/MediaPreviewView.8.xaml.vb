' Loads the current media item into the preview player and shows its waveform, times, buttons and
' markers. It also loads station settings and handles the Delete and Escape keys.
' DisplayDetailsAsync drives the display: it calls DisplayWaveformAsync, which cues the item
' through CueMediaItemIntoPlayerAsync and reads peak data. It then refreshes details on the
' dispatcher, checks times and updates buttons. Cueing is serialised by _CueingSemaphore, and the
' Delete key trims the item's start or end to the current selection.
Option Strict Off
Option Explicit On

Imports GaldeLio.Multimedia6


Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6
Imports GaldeLio.SmoothStream6
Imports GaldeLio.Multimedia6.Utilities

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Imports Telerik.Windows.Controls

Imports GongSolutions.Wpf.DragDrop

Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl

#Region "Display"

    Private Async Function DisplayDetailsAsync() As Task

        Debug.EnterMethod()

        ' The wait cursor stays up until every awaited step inside the Using block has finished.
        Using New WaitCursor
            Await DisplayWaveformAsync()
            ' The refresh is awaited on the application dispatcher, so the time check and button
            ' update below always run after it.
            Await Application.Current.Dispatcher.InvokeAsync(New Action(AddressOf RefreshDetailsOnDispatcher))
            Debug.Append("Calling CheckAndUpdateTimes")
            CheckAndUpdateTimes(False)
            UpdateButtons()
            ' Focus moves to the waveform display only when the user's preference asks for it, the
            ' content is Audio or Waveform, and the display is visible.
            If _CurrentUser.Preferences.SmoothEdit.SetFocusToMediaContentOnLoad Then
                Select Case _MediaItem.ContentType
                    Case MediaContentTypesEnum.Audio, MediaContentTypesEnum.Waveform
                        Try
                            If WaveFormDisplay.Visibility = Visibility.Visible Then
                                WaveFormDisplay.Focus()
                            End If
                        Catch ex As Exception
                            If WaveFormDisplay.Visibility = Visibility.Visible Then
                                WaveFormDisplay.Focus()
                            End If
                        End Try
                End Select
            End If
        End Using

        Debug.ExitMethod()

    End Function

    Private Async Function DisplayWaveformAsync() As Task
        ' Whether the content exists is checked only once, when it is still unset; a value found
        ' earlier is reused.
        If _MediaItem.ContentExists = ContentExistsEnum.My_NotSet Then _MediaItem.CheckContentExists()
        Debug.Append("Checking for length for preview open")
        ' Only file content is cued and given peak data; any other content skips straight to the
        ' zoom buttons and markers.
        If _MediaItem.ContentExists = ContentExistsEnum.File_IsAFile Then

            Await CueMediaItemIntoPlayerAsync(False)

            ' Waveform items read a peak file whose name the database derives from MediaId, and
            ' other items read peaks from the audio at MediaLocation. On any read error PeakFile
            ' is cleared, but the display still gets the item and is redrawn.
            If _MyriadDatabase.DatabaseSettings.Media.PeakFilesEnabled Then
                PeakFile = New PeakFile
                If _MediaItem.ContentType = MediaContentTypesEnum.Waveform Then
                    Dim peakfilename As String = _MyriadDatabase.Media.GetPeakFilename(_MediaItem.MediaId)
                    If _PeakFile.ReadPeakFile(peakfilename) = PeakFile.PeakFileErrorEnum.No_Error Then
                        WaveFormDisplay.PeakFile = _PeakFile
                    Else
                        PeakFile = Nothing
                    End If
                Else
                    If _PeakFile.ReadAudioPeakFile(_MediaItem.MediaLocation, False) = PeakFile.PeakFileErrorEnum.No_Error Then
                        WaveFormDisplay.PeakFile = _PeakFile
                    Else
                        PeakFile = Nothing
                    End If
                End If

                WaveFormDisplay.MediaItem = _MediaItem
                WaveFormDisplay.UpdateDisplay(True)
            End If

            If _Player.State.HasContent Then
                ' SeekStartAsync is started without being awaited, so the zoom and marker updates
                ' run straight away.
                SeekStartAsync()
            End If

        End If

        UpdateZoomButtons()

        Debug.Append("Updating Markers")
        UpdateMarkers()

    End Function


    Private Async Function CueMediaItemIntoPlayerAsync(autoResumeIfPlaying As Boolean) As Task
        ' This sub will cue the part into the player
        ' This sub will not no anything on the form, that must be done elsewhere

        If _Player Is Nothing Then Return

        ' Only one cue runs at a time, and Finally releases the semaphore even when cueing throws.
        ' A missing player returns before the wait, so nothing is held.
        Await _CueingSemaphore.WaitAsync
        Try
            _MediaItem.CheckTimings()

            Dim mediaitem As MediaItem = _MediaItem

            ' Resume intent and position are read before the player is closed, so they describe
            ' the item that was loaded.
            Dim [resume] As Boolean = autoResumeIfPlaying AndAlso _Player.State.IsPlaying

            Dim time As TimeSpan = _Player.State.PlayedTimeActual

            Await _Player.CloseAsync(PlayerEventArgs.ActionSourceEnum.User)

            'If required cue the item and set the player time

            Dim cued = Await _Player.CueItemAsync(mediaitem, Nothing)

            If cued Then

                ' The old position is carried to the new item, passed through ModGeneral.ToRange
                ' with the item's start and end.
                time = ModGeneral.ToRange(time, _MediaItem.MediaLength.Start, _MediaItem.MediaLength.End)

                Await _Player.SeekActualPositionAsync(time, PlayerEventArgs.ActionSourceEnum.Unknown)

                If [resume] Then
                    Await _Player.PlayAsync(PlayerEventArgs.ActionSourceEnum.Unknown)
                End If

            End If

        Catch ex As Exception
            ' Errors are reported rather than rethrown, so callers carry on to the display steps.
            Debug.ReportError("cueing a media item into the player", ex, True, True)
        Finally
            _CueingSemaphore.Release()
        End Try


    End Function

#End Region

    Public Async Function LoadSettingsAsync() As Task(Of Boolean)

        Debug.EnterMethod()

        Await ViewModel.LoadInformationAsync(_MyriadDatabase, My.Application.DirectoryDatabase, _CurrentUser)

        ' Station ids are set before ReadAllStationsAndAttributesAsync is called, and the function
        ' returns True whenever it completes.
        ViewModel.StationId = _StationId
        ViewModel.AttributesStationId = _AttributesStationId
        Await ViewModel.ReadAllStationsAndAttributesAsync(False)

        Debug.ExitMethod()

        Return True

    End Function


    ''' <summary>
    ''' The sender is ignored; only the item's location is resolved against the application's
    ''' database directory.
    ''' </summary>
    Public Shared Async Function ResolveMediaLocationAsync(sender As MediaPlayerBase, item As MediaItem) As Task
        Await DbCoreShared.ResolveMediaItemLocationAsync(item, My.Application.DirectoryDatabase)
    End Function

#Region "Manage Keyboard Shortcuts"

    Private Async Sub Me_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        Select Case e.Key
            Case Key.Delete
                If MediaItem IsNot Nothing Then
                    ' Delete trims only a selection that touches one end. For example, a 0 to 5 s
                    ' selection on a 60 s item moves Start to 5 s, and a 50 s to 60 s selection
                    ' moves End to 50 s.
                    If SelectedStartTime = TimeSpan.Zero AndAlso SelectedLength > TimeSpan.Zero AndAlso SelectedEndTime < MediaItem.TotalLength Then
                        MediaItem.MediaLength.Start = SelectedEndTime
                        CheckAndUpdateTimes(True)
                    ElseIf SelectedStartTime > TimeSpan.Zero AndAlso ModGeneral.IsTimeNear(SelectedEndTime, MediaItem.TotalLength, 0.01) Then
                        MediaItem.MediaLength.End = SelectedStartTime
                        CheckAndUpdateTimes(True)
                    End If
                End If

            Case Key.Escape
                ' Escape is always marked handled but stops playback only while playing.
                e.Handled = True
                Select Case TransportStatus
                    Case SmoothEditTransportStatusEnum.Playing
                        Await StopPlaybackAsync()
                End Select
        End Select

    End Sub

#End Region

End Class

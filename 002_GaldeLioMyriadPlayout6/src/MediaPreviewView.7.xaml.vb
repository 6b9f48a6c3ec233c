Imports System.Collections.ObjectModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI.WorkspaceElements
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.StationsDirectory
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6.UI.WaveFormDisplay
Imports GaldeLio.Multimedia6
Imports GaldeLio.Common6.UI.ManagerControls
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports System.Windows
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.ContestsAndPuzzles


Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl

#Region " Public Methods "


    ''' <summary>
    ''' Displays the detail of a media in the MediaPreview view
    ''' </summary>
    ''' <returns>True if successful; File could not be found or openned incorrectly False.</returns>
    Public Async Function OpenMediaAsync(editMediaId As Integer) As Task(Of Boolean)

        Debug.EnterMethod()

        ' IsLoading must be reset on every return path, including the early failures.
        IsLoading = True

        'Clear current selection and reset smooth edit so other elements cannot interfere with any loading changes
        Await ClearDetailsAsync(True)

        ' The preview is cleared before the id is checked, so an invalid id still leaves it empty.
        If Not _MyriadDatabase.Media.IsMediaIdValid(editMediaId) Then
            IsLoading = False
            Debug.ExitMethod("Invalid media Id")
            Return False ' Problem reading file
        End If

        Dim newMediaItem = _MyriadDatabase.Media.ReadEntireItem(editMediaId, False)
        If newMediaItem Is Nothing Then
            IsLoading = False
            Debug.ExitMethod("Failed to read a media Item")
            Return False ' Problem reading file
        End If

        ' Loading errors are reported inside and not rethrown, so True is returned even if loading
        ' stopped part way.
        Await OpenMediaInternalAsync(editMediaId, newMediaItem)

        IsLoading = False

        ' force ui to updates its commands 
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)

        Debug.ExitMethod()
        Return True
    End Function

    Public Async Function OpenMediaAsync(mediaItem As MediaItem) As Task(Of Boolean)

        Debug.EnterMethod()

        IsLoading = True

        'Clear current selection and reset smooth edit so other elements cannot interfere with any loading changes
        Await ClearDetailsAsync(True)

        If mediaItem Is Nothing Then
            IsLoading = False
            Debug.ExitMethod("No Media item")
            Return False ' Problem reading file
        End If


        Await OpenMediaInternalAsync(mediaItem.MediaId, mediaItem)

        IsLoading = False

        ' force ui to updates its commands 
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)

        Debug.ExitMethod()
        Return True
    End Function

    Private Async Function OpenMediaInternalAsync(ByVal editMediaId As Integer, ByVal newMediaItem As MediaItem) As Task

        If newMediaItem IsNot Nothing Then
            Try
                Using New WaitCursor

                    'load lengths, castings to the GUI and Reset audio format
                    newMediaItem.IngestCategoryName = Nothing

                    'filter only advert lines for the relevant media item
                    If newMediaItem.ItemType = MediaItemTypes.AdvertNetMediaTraffic Then
                        ' Advert lines are loaded only for advert traffic items. For other items
                        ' the lines stay as ClearDetailsAsync left them.
                        Dim advertLines = Await _MyriadDatabase.AdvertsStorage.ReadAllAdvertLinesAsync(newMediaItem.MediaId, Nothing, False)

                        For Each mediaItemPerStationDetails In ViewModel.MediaItemPerStationDetails
                            ' Each station gets its own collection holding only its lines. A
                            ' station with no lines gets an empty collection.
                            Dim relevantAdvertLines As New ObservableCollection(Of AdvertLine)((From advertLine In advertLines Where advertLine.StationId = mediaItemPerStationDetails.StationId))
                            mediaItemPerStationDetails.AdvertLines = relevantAdvertLines
                        Next
                    End If

                    ' Load Media Item into local Variable
                    MediaItem = newMediaItem
                    ' The file attribute is set only for a non-empty location.
                    If _MediaItem.MediaLocation > "" Then
                        GeneralEx.SetTemporaryFileAttribute(_MediaItem.MediaLocation)
                    End If

                    'set markers according to timing data read for the media item
                    'This will force all markers to be recalculated
                    _MediaItem.CreateMarkersFromTiming()

                    Dim newItem = False
                    'Do a few checks to make sure the new media item is in order

                    'if this is a VO Part without a Total Length, assign a length to it
                    If _MediaItem.TotalLength < TimeSpan.Zero Then

                        'if this is a new part, force the Total Length
                        _MediaItem.ContentType = MediaContentTypesEnum.AudioCart

                        If _MediaItem.Guid.Equals(Guid.Empty) Then _MediaItem.Guid = Guid.NewGuid()

                        Dim partId = _MediaItem.MediaId

                        'check if there is an informatio for this new part in the VO Track table
                        Dim thisPartInf = _MyriadDatabase.Media.ReadMediaRangeForId(partId)
                        ' Range information is optional. Colours are copied only when the range
                        ' defines them.
                        If thisPartInf IsNot Nothing Then
                            _MediaItem.ItemType = thisPartInf.ItemType
                            _MediaItem.IsSweeper = thisPartInf.IsSweeper
                            If thisPartInf.Settings.BackColor IsNot Nothing Then _MediaItem.BackColor = thisPartInf.Settings.BackColor.Value
                            If thisPartInf.Settings.TextColor IsNot Nothing Then _MediaItem.TextColor = thisPartInf.Settings.TextColor.Value
                        End If

                        _MediaItem.AudioFormat = _MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat.GetCopy()
                        ' New parts get the primary audio format, a file name derived from the id
                        ' and that format, and a zero length, so the file length read below
                        ' replaces it.
                        _MediaItem.MediaLocation = _MyriadDatabase.Media.GetItemFilename(editMediaId, _MediaItem.AudioFormat.FormatType)
                        _MediaItem.TotalLength = TimeSpan.Zero
                        newItem = True

                    End If

                    If _MediaItem.AudioFormat Is Nothing Then _MediaItem.AudioFormat = _MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat.GetCopy()

                    ' if the total length recorded in the database is 0 (VO Track) or the file length is not the same as the recorded one, update the length to be correct
                    Dim dbLength = _MediaItem.TotalLength
                    Dim audioLength As TimeSpanResult
                    Select Case _MediaItem.ContentType
                        Case MediaContentTypesEnum.AudioCart
                            audioLength = MultimediaMethods.ReadAudioFileLength(_MediaItem.MediaLocation)
                            ' A file whose length cannot be read gives -1 s. A new part stored as
                            ' zero is then held at zero rather than going negative.
                            _MediaItem.TotalLength = If(audioLength IsNot Nothing, audioLength.Result, TimeSpan.FromSeconds(-1))

                        Case MediaContentTypesEnum.DataFile_AudioSilenceMask
                            If _MediaItem.MediaLocation > "" Then
                                audioLength = MultimediaMethods.ReadAudioFileLength(_MediaItem.MediaLocation)
                                ' Silence masks are measured only when they have a location.
                                ' Otherwise the stored length is kept.
                                _MediaItem.TotalLength = If(audioLength IsNot Nothing, audioLength.Result, TimeSpan.FromSeconds(-1))
                            End If

                    End Select

                    ' protect against reading 0 length from the file
                    If dbLength = TimeSpan.Zero And _MediaItem.TotalLength < TimeSpan.Zero Then _MediaItem.TotalLength = TimeSpan.Zero


                    ' After the new-part block the stored length is never negative, so the else
                    ' branch runs only when a positive length was stored but the file length could
                    ' not be read.
                    If dbLength >= TimeSpan.Zero And _MediaItem.TotalLength >= TimeSpan.Zero Then

                        ' if the filelength and the recorded length differ by more than 1/20th second, fix the database:
                        If Not IsTimeNear(dbLength, _MediaItem.TotalLength, 0.05) Then
                            ' The stored length is rewritten only when it differs from the file by
                            ' more than 0.05 s. For example, stored 30.00 s and file 30.04 s
                            ' leaves the record alone, but a file of 30.10 s triggers the write.
                            Debug.Append("Updating Cart header due to length mismatch")
                            'do we need to adjust the end of media or the extro. only if they both are at the end of the file
                            If _MediaItem.MediaLength.End >= dbLength - TimeSpan.FromSeconds(0.05) Or _MediaItem.MediaLength.End.TotalSeconds <= 0.05 Then _MediaItem.MediaLength.End = _MediaItem.TotalLength
                            ' The extro is moved only if it started within 0.05 s of the old
                            ' stored end, or at zero. It is then collapsed to zero width at the
                            ' end of the media, which the line above may already have moved.
                            If _MediaItem.Extro.Start >= dbLength - TimeSpan.FromSeconds(0.05) Or _MediaItem.Extro.Start.TotalSeconds <= 0.05 Then _MediaItem.Extro.SetStartAndEnd(_MediaItem.MediaLength.End, _MediaItem.MediaLength.End)
                            If _MediaItem.ItemTitle = "" Then _MediaItem.ItemTitle = SmoothEditShared.NewMediaString


                            'if this is an existing file, skip the update of the database section. this could lead to other portions to fail in updating 
                            'the database
                            Const updateFlags = MyriadMedia.WriteMediaItemFlags.DontUpdateHistoryData Or
                            MyriadMedia.WriteMediaItemFlags.SkipUpdatingDuration
                            ' The write happens only on a length mismatch. History data is not
                            ' updated, and duration updating is skipped.
                            _MyriadDatabase.Media.WriteItem(_MediaItem, MediaItemAdditionalInfoEnum.None, updateFlags)

                        End If

                    Else ' new media, the length is not valid yet. Make it empty
                        ' The media range is reset to run from zero to the current total length,
                        ' and the loops and hook are emptied.
                        _MediaItem.MediaLength.SetStartAndEnd(TimeSpan.Zero, _MediaItem.TotalLength)
                        _MediaItem.Loops.Clear()
                        _MediaItem.Hook.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                    End If

                    ' The waveform control is assigned through its dispatcher, and only after the
                    ' lengths and markers above are final.
                    Await Dispatcher.InvokeAsync(Sub() WaveFormDisplay.MediaItem = _MediaItem)

                    Await DisplayDetailsAsync()

                    HideProgressBar()

                    ' The new-item flag is set only after the details are shown.
                    ViewModel.IsNewItem = newItem

                End Using

            Catch ex As Exception
                Debug.ReportError("loading a media item into the MediaPreview view", ex, True, True)
            End Try
        End If


    End Function

    Public Async Function ReloadDetailsAsync(ByVal silentMode As Boolean) As Task

        If MediaItem IsNot Nothing Then
            ' Reloading rereads the item from the database by id, and the preview is cleared
            ' first.
            Await OpenMediaAsync(MediaItem.MediaId)
        End If

    End Function

    ''' <summary>
    ''' reset / clear all GUI elements from the preview area
    ''' </summary>
    Public Async Function ClearDetailsAsync(ByVal silentMode As Boolean) As Task

        Debug.EnterMethod()

        'reset the editing window
        SelectedTimingEditor = SmoothEdit.TimingEditor.None

        ' Marker updates are held off while the item, selection and player are being reset. They
        ' are re-enabled only at the end.
        InhibitUpdatingMarkers = True

        MediaItem = Nothing

        ' clear casting per station details
        If ViewModel?.MediaItemPerStationDetails IsNot Nothing Then
            For Each mediaItemPerStationDetails In ViewModel.MediaItemPerStationDetails
                mediaItemPerStationDetails?.AdvertLines?.Clear()
            Next
        End If

        PeakFile = Nothing


        'set default range to wave form display
        WaveFormDisplay.MediaItem = _MediaItem
        WaveFormDisplay.PeakFile = Nothing
        WaveFormDisplay.UpdateDisplay(silentMode)

        SetSelectionProperties(TimeSpan.Zero, TimeSpan.Zero)

        'Unload the media form the media player so it does not continue to play
        If _Player IsNot Nothing AndAlso _Player?.State.Status <> MediaPlayerState.StatusEnum.NoMediaLoaded Then
            ' The player is closed only when it has media loaded.
            Await _Player.CloseAsync()
        End If

        PlayMode = PSQAudioEditorAx.PlayModeEnum.PlayOff
        InhibitUpdatingMarkers = False

        'Reset Undo and Redo
        ClearEdits()
        ' Undo and redo are cleared before the buttons refresh, so the buttons reflect the empty
        ' history.
        UpdateButtons()


        Debug.ExitMethod()
    End Function

#End Region

End Class

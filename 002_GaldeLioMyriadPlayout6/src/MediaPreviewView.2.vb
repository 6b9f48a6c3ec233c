Imports System.ComponentModel
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadCore6.ModGeneral
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.UI

Partial Public Class MediaPreviewView
  Inherits System.Windows.Controls.UserControl
  Implements INotifyPropertyChanged
  Implements MyriadDatabaseCore6.IViewTileStation
  Implements MyriadDatabaseCore6.IViewTileDatabase
  Implements MyriadDatabaseCore6.IViewTileEngine
  Implements GongSolutions.Wpf.DragDrop.IDropTarget

#Region "Public Methods"
  ''' <summary>
  ''' Description: Toggle Play / Pause
  ''' </summary>
  ''' <series>Myriad</series>
  Public Async Sub PlayPauseToggleAsync()
    If _MediaItem Is Nothing Then Exit Sub

    With _Player
      Select Case .State.Status
        Case MediaPlayerState.StatusEnum.Stopped, MediaPlayerState.StatusEnum.Paused
          Await .PlayAsync
        Case MediaPlayerState.StatusEnum.Unknown
          ' Unknown means nothing is cued, and only LIVE items are cued from here.
          If ViewModel Is Nothing OrElse _MediaItem.ContentType <> MyriadCore6.MediaContentTypesEnum.LiveStream Then Exit Sub

          Dim copyItem = _MediaItem.DeepCopy
          Dim strStreamURL = ViewModel.StreamURL

          If Await .CueItemAsync(copyItem, Nothing) Then
            Await .PlayAsync
          End If
        Case MediaPlayerState.StatusEnum.Playing
          Await .PauseAsync
      End Select
    End With
  End Sub ' PlayPauseToggleAsync

  ''' <summary>
  ''' Pushes Play to the Media Player
  ''' </summary>
  ''' <series>Myriad</series>
  Public Async Sub Play()
    With _Player
      Select Case .State.Status
        ' Unlike the toggle, Unknown does nothing here, so no item gets cued.
        Case MediaPlayerState.StatusEnum.Unknown, MediaPlayerState.StatusEnum.Playing
        Case MediaPlayerState.StatusEnum.Stopped, MediaPlayerState.StatusEnum.Paused
          Await .PlayAsync()
      End Select
    End With
  End Sub ' Play

  ''' <summary>
  ''' Cues and starts playing the current hook of the media item
  ''' </summary>
  ''' <series>Myriad</series>
  Private Async Sub PlayHook()
    If _MediaItem IsNot Nothing Then
      ' Awaited first because the seek sets a zero-length selection; the next line must replace it
      ' with the hook span.
      Await SeekToPositionAsync(_MediaItem.Hook.Start)

      SetSelection(_MediaItem.Hook.Start, _MediaItem.Hook.Length)

      ' Play the hook
      PlayMode = PSQAudioEditorAx.PlayModeEnum.Play

      ' Play / Pause
      If TransportStatus <> SmoothEditTransportStatusEnum.Playing Then Me.PlayPauseToggleAsync()
    End If
  End Sub

  ''' <summary>
  ''' Skip to the enter point of the media item
  ''' </summary>
  ''' <series>Myriad</series>
  Private Async Sub PlayIntro()
    If _MediaItem IsNot Nothing Then
      Await SeekToPositionAsync(_MediaItem.Intro.Start)

      SetSelection(_MediaItem.Intro.Start, _MediaItem.Intro.Length)

      ' Play the intro
      PlayMode = PSQAudioEditorAx.PlayModeEnum.Play

      ' Play / Pause
      If TransportStatus <> SmoothEditTransportStatusEnum.Playing Then Me.PlayPauseToggleAsync()
    End If
  End Sub

  ''' <summary>
  ''' Skip to the end of the media item
  ''' </summary>
  ''' <series>Myriad</series>
  Private Async Sub PlayEnding()
    If _MediaItem IsNot Nothing Then
      With _MediaItem
        ' An extro within 0.1 s of the end counts as no extro, so the seek goes 15 s back, e.g.
        ' 2:59.95 becomes 2:44.95.
        If .Extro.Start >= .MediaLength.End - TimeSpan.FromSeconds(0.1) Then
          ' Skip to 15 seconds before the end of the clip, or 7.5 seconds before the start of the extro
          Await SeekToPositionAsync(.Extro.Start - TimeSpan.FromSeconds(15))
        Else
          Await SeekToPositionAsync(.Extro.Start - TimeSpan.FromSeconds(7.5))
        End If

        ' Play / Pause
        If TransportStatus <> SmoothEditTransportStatusEnum.Playing Then Me.PlayPauseToggleAsync()
      End With
    End If
  End Sub

  ''' <summary>
  ''' Cues the transport to the given position
  ''' </summary>
  ''' <param name="position">Must be a value between TimeSpan.Zero and _MediaItem.TotalLength</param>
  ''' <series>Myriad</series>
  Private Async Function SeekToPositionAsync(position As TimeSpan) As Task
    If _MediaItem Is Nothing Then Exit Function

    ' A zero timeout makes this return at once, so a seek that arrives while another is running is
    ' dropped, not queued.
    Dim haveLock = Await _SeekInProgressSemaphore.WaitAsync(TimeSpan.Zero)
    If Not haveLock Then Exit Function

    Try
      ' Clamping covers callers that compute positions before the start, e.g. PlayEnding with an
      ' extro at 10 s seeks to -5 s, which becomes zero.
      position = ToRange(position, TimeSpan.Zero, _MediaItem.TotalLength)

      SetSelection(position, TimeSpan.Zero)

      ' The selection still moves when nothing is cued; only the player seek needs a known state.
      If _Player.State.Status <> MediaPlayerState.StatusEnum.Unknown Then
        Await _Player.SeekActualPositionAsync(position)
      End If
    Catch
    Finally
      ' Released in Finally so a failing seek cannot block every later seek. An early exit above
      ' never reaches here, so only a held lock is released.
      _SeekInProgressSemaphore.Release()
    End Try
  End Function

  ' Move to the start of the item
  ''' <summary>
  ''' Cues the transport to the start position
  ''' </summary>
  ''' <series>Myriad</series>
  Private Async Sub SeekStartAsync()
    If _Player.State.Status <> MediaPlayerState.StatusEnum.Unknown Then
      Await _Player.SeekActualPositionAsync(_MediaItem.MediaLength.Start)
      SetSelection(_MediaItem.MediaLength.Start, TimeSpan.Zero)
    End If

  End Sub

#End Region ' Private Methods

End Class

' Drives transport control of a media preview player from the user interface: seeking to the clip
' end, stopping, toggling play and stop, and stepping forward or backward. Every path checks the
' shared _Player's status first, so nothing happens once the player is stopped. The
' keyboard-driven seek subs choose a step size from the modifier keys held down and then call the
' awaitable seek functions, which do the actual position change.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.TimedEvents
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.TimedEvents
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Multimedia6

Imports GongSolutions.Wpf.DragDrop

Imports Newtonsoft.Json

Partial Public Class MediaPreviewView
	Inherits UserControl
	Implements INotifyPropertyChanged
	Implements IViewTileStation
	Implements IViewTileDatabase
	Implements IViewTileEngine
	Implements IDropTarget


#Region "Method direct from UI - these will not add a clip"

#Region "My"

	''' <summary>
	''' Seek to the end of the current clip
	''' </summary>
	Private Async Sub SeekEndAsync()
		' Seeking is skipped while stopped; otherwise the selection is then collapsed to a
		' zero-length point at the clip end.
		If _Player.State.Status <> MediaPlayerState.StatusEnum.Stopped Then
			Await _Player.SeekActualPositionAsync(_MediaItem.MediaLength.End, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.None)
			SetSelection(_MediaItem.MediaLength.End, TimeSpan.Zero)
		End If
	End Sub

#End Region

#Region "Play, Pause, Stop"

	''' <summary>
	''' Async Sub wrapper so UI handlers can trigger the stop without awaiting a Task.
	''' </summary>
	Private Async Sub StopPlaybackByUser()
		Await StopPlaybackAsync()
	End Sub

	Private Async Function StopPlaybackAsync() As Task
		If _Player.State.Status <> MediaPlayerState.StatusEnum.Stopped Then
			' Pauses first, then either closes the player or rewinds it to SelectedStartTime so
			' the next play starts from the selection.
			Await _Player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.None)
			Select Case _MediaItem.ContentType
				Case MediaContentTypesEnum.Voicetrack
					' Voicetracks are closed outright instead of being rewound.
					Await _Player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.None)
				Case Else
					Await _Player.SeekActualPositionAsync(SelectedStartTime, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.None)
			End Select
		End If
	End Function

	Private Async Sub PlayStopToggle()
		' Playing stops playback, while Initialing or None start it through PlayPauseToggleAsync,
		' which is called without being awaited.
		Select Case _TransportStatus
			Case SmoothEditTransportStatusEnum.Playing
				Await StopPlaybackAsync()
			Case SmoothEditTransportStatusEnum.Initialing, SmoothEditTransportStatusEnum.None
				PlayPauseToggleAsync()
			Case SmoothEditTransportStatusEnum.Recording

		End Select
	End Sub




#End Region

#Region "Seek left & right"

	''' <summary>
	''' Seek forward by an amount chosen by the modifier keys held down
	''' </summary>
	Public Async Sub SeekForward()
		Dim _SeekAmount As TimeSpan = TimeSpan.FromSeconds(1)

		If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then _SeekAmount = TimeSpan.FromSeconds(5)
		' Ctrl is checked after Shift, so it wins when both are held: Shift+Ctrl gives 0.25 s,
		' Shift alone 5 s, and no modifier 1 s.
		If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then _SeekAmount = TimeSpan.FromSeconds(0.25)

		Await SeekForwardAsync(_SeekAmount)
	End Sub

	''' <summary>
	''' Seek forward by the given amount
	''' </summary>
	Public Async Function SeekForwardAsync(seekAmount As TimeSpan) As Task

		' A zero or negative amount does nothing, as does a stopped player.
		If seekAmount > TimeSpan.Zero AndAlso _Player.State.Status <> MediaPlayerState.StatusEnum.Stopped Then
			With _Player

				' The target is bounded by zero and the playing item's end, so at 0:58 of a 1:00
				' item a 5 s step lands on 1:00.
				Await .SeekActualPositionAsync(ToRange(.State.PlayedTimeActual + seekAmount, TimeSpan.Zero, .State.MediaItem.MediaLength.End), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.None)
			End With
		End If



	End Function

	''' <summary>
	''' Seek backwards by an amount chosen by the modifier keys held down
	''' </summary>
	Public Async Sub SeekBackward()
		Dim _SeekAmount As TimeSpan = TimeSpan.FromSeconds(1)

		If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then _SeekAmount = TimeSpan.FromSeconds(5)
		If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then _SeekAmount = TimeSpan.FromSeconds(0.25)

		Await SeekBackwardAsync(_SeekAmount)
	End Sub

	''' <summary>
	''' Seek backwards by the given amount
	''' </summary>
	Public Async Function SeekBackwardAsync(seekAmount As TimeSpan) As Task
		If seekAmount > TimeSpan.Zero AndAlso _Player.State.Status <> MediaPlayerState.StatusEnum.Stopped Then
			With _Player

				' Going back 5 s from 0:02 gives -0:03, which is bounded up to zero.
				Await .SeekActualPositionAsync(ToRange(.State.PlayedTimeActual - seekAmount, TimeSpan.Zero, .State.MediaItem.MediaLength.End), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.None)
			End With
		End If


	End Function


#End Region

#End Region


End Class

' Partial code for a WPF user control that reports waveform scanning and starts preview playback
' from timing editors. Scan progress events show, update and hide a progress bar. When the scan
' completes, the stored peak file goes to the waveform display, which then zooms to broadcast
' mode. Several small handlers only ask the commands to re-check whether they can run. A play
' request from a timing editor seeks to the selected timing point and starts playback if it is not
' already playing.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Multimedia6
Imports Prism.Commands
Imports Telerik.Windows.Controls

Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl

#Region "Properties"

    Public Property ScanWaveformCommand As DelegateCommand

    ''' <summary>
    ''' ScanWaveformCommand_Completed copies this to WaveFormDisplay.PeakFile, so the display gets
    ''' whatever value it holds at that moment.
    ''' </summary>
    Private Property _PeakFile As PeakFile

    Public Property AudioEditorActionCommand As DelegateCommand(Of SmoothEditAudioEditorActionEnum?)

#End Region

#Region "Controls"

    Friend WithEvents WaveFormGrid As System.Windows.Controls.Grid
    Friend WithEvents ProgressOuterBorder As System.Windows.Controls.Border
    Friend WithEvents ProgressProgressBar As RadProgressBar
    Friend WithEvents SimplePositionProgressBar As RadProgressBar
    Friend WithEvents LoadingCover As System.Windows.Controls.Border
    Friend WithEvents PlayButtonImage As System.Windows.Controls.Image

#End Region

#Region "Delegate Commands"

    Private Sub ScanWaveformCommand_Refresh()
        ScanWaveformCommand.RaiseCanExecuteChanged()
    End Sub

    Private Sub ScanWaveformCommand_ProgressChanged(p As ProgressReason)
        ' Only Start, Update and End are handled, and any other reason is ignored; Update copies
        ' only the current-action fraction.
        Select Case p.Reason
            Case ProgressReason.ReasonEnum.Start
                Me.DisplayProgressBar(My.Resources.GeneralResources.ScanningFileEllipsisText)
            Case ProgressReason.ReasonEnum.Update
                Me.Progress.CurrentActionProgress = p.Progress.CurrentActionProgress
            Case ProgressReason.ReasonEnum.End
                Me.HideProgressBar()
        End Select
    End Sub

    Private Sub ScanWaveformCommand_Completed()
        WaveFormDisplay.PeakFile = _PeakFile
        ' The peak file is assigned first, so the zoom applies to the newly scanned data.
        Me.ZoomExecute(SmoothEditZoomModeEnum.Broadcast)
    End Sub

    Private Sub ScanWaveformCommand_RefreshAfterScan()
        ScanWaveformCommand.RaiseCanExecuteChanged()
    End Sub

    Private Sub ClearEdits_Execute()
        ClearEdits()
    End Sub

    Private Sub ScanWaveformCommand_RefreshAfterClear()
        ScanWaveformCommand.RaiseCanExecuteChanged()
    End Sub

    Private Sub EditorCommands_Refresh()
        AudioEditorActionCommand.RaiseCanExecuteChanged()
        ScanWaveformCommand.RaiseCanExecuteChanged()
    End Sub

    Private Sub EditorCommands_RefreshOnViewChange()
        AudioEditorActionCommand.RaiseCanExecuteChanged()
        ScanWaveformCommand.RaiseCanExecuteChanged()
    End Sub

#End Region

#Region "Transport Controls Handlers"

    Private Async Sub MediaTimingEditorControl_PlayTimingEvent(sender As MediaTimingEditorControl, e As EventArgs)
        If sender Is Nothing Then Exit Sub
        ' A play request made while loading is dropped, not queued.
        If Me.TransportStatus = SmoothEditTransportStatusEnum.Loading Then Exit Sub

        ' Play-and-stop mode is forced before seeking, whatever mode was set before.
        Me.PlayMode = QUARERAAudioEditorAx.PlayModeEnum.PlayAndStop ' make sure
        Dim metc As MediaTimingEditorControl = sender
        ' Outro seeks to the timing's Middle, End seeks to its End, and every other parameter
        ' seeks to Start.
        Select Case metc.TimingParam

            Case TimingParamEnum.Outro ' used to be Cue
                Dim mt = metc.MediaTiming.Timing
                Await Me.SeekToPositionAsync(mt.Middle)

            Case TimingParamEnum.End
                Dim mt = metc.MediaTiming.Timing
                Await Me.SeekToPositionAsync(mt.End)

            Case Else
                Dim mt = metc.MediaTiming.Timing
                Await Me.SeekToPositionAsync(mt.Start)

        End Select

        ' Status is checked after the seek finishes; the toggle is not awaited, so this handler
        ' returns without waiting for playback to begin.
        If Me.TransportStatus <> SmoothEditTransportStatusEnum.Playing Then Call Me.PlayPauseToggleAsync()

    End Sub

#End Region

End Class

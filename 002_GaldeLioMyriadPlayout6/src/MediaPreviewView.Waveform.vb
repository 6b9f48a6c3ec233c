Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadMediaEngineCore6

Partial Public Class MediaPreviewView
    ''' <summary>The item whose waveform a scan builds.</summary>
    Private Property WaveFormMediaItem As MediaItem

    ''' <summary>Scans the audio of WaveFormMediaItem again and writes its peak file, which the display then reads.</summary>
    Private Sub CreateData()
        Dim item = WaveFormMediaItem
        If item Is Nothing OrElse String.IsNullOrEmpty(item.MediaLocation) Then Return
        Call New PeakFile().ReadAudioPeakFile(item.MediaLocation, True)
    End Sub

    ''' <summary>Shows the item's details again once its waveform is in.</summary>
    Private Sub RefreshDetailsOnDispatcher()
        NotifyPropertyChanged(NameOf(MediaItem))
        UpdateZoomButtons()
    End Sub
End Class

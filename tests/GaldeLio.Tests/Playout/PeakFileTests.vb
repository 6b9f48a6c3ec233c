Imports System.IO
Imports GaldeLio.Multimedia6
Imports NAudio.Wave

Public Class PeakFileTests

    <Fact>
    Public Sub AScannedWaveformIsWrittenBesideTheAudioAndReadBack()
        Dim audioFile = Path.Combine(Path.GetTempPath(), "Preview" & Guid.NewGuid.ToString("N") & ".wav")
        Try
            ' 1000 stereo frames: the left channel peaks at half scale in the second block, the right stays silent.
            Using writer As New WaveFileWriter(audioFile, New WaveFormat(44100, 16, 2))
                For frame As Integer = 0 To 999
                    writer.WriteSample(If(frame = 300, 0.5F, 0.1F))
                    writer.WriteSample(0F)
                Next
            End Using

            Dim scanned As New PeakFile
            Assert.Equal(PeakFile.PeakFileErrorEnum.No_Error, scanned.ReadAudioPeakFile(audioFile, False))
            Assert.True(File.Exists(PeakFile.GetPeakFilename(audioFile)))

            Dim read As New PeakFile
            Assert.Equal(PeakFile.PeakFileErrorEnum.No_Error, read.ReadPeakFile(PeakFile.GetPeakFilename(audioFile)))
            Assert.Equal(1000L, read.CurrentHeader.AudioNumberSamples)
            Assert.Equal(4, read.Peaks.GetLength(0))
            Assert.InRange(read.Peaks(1, 0), 16000S, 16400S)
            Assert.InRange(read.Peaks(0, 0), 3200S, 3300S)
            Assert.Equal(0S, read.Peaks(1, 1))
        Finally
            File.Delete(audioFile)
            File.Delete(PeakFile.GetPeakFilename(audioFile))
        End Try
    End Sub

    <Fact>
    Public Sub AFileThatIsNoPeakFileIsRefused()
        Dim notPeaks = Path.GetTempFileName()
        Try
            File.WriteAllText(notPeaks, "not a waveform")
            Assert.Equal(PeakFile.PeakFileErrorEnum.Invalid_File, New PeakFile().ReadPeakFile(notPeaks))
        Finally
            File.Delete(notPeaks)
        End Try
    End Sub
End Class

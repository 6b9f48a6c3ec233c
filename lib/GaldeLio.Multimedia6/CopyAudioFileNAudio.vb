Imports GaldeLio.Common6
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace GaldeLio.Multimedia6
    ''' <summary>Copies and scans audio files through NAudio.</summary>
    Public Class CopyAudioFileNAudio
        Inherits CopyAudioFileBase

        ''' <summary>
        ''' Copies an audio file as 16-bit WAV in the destination's sample rate and channels
        ''' (NAudio writes no compressed format here, so any other destination format fails).
        ''' </summary>
        Public Function CopyAudioFile(sourceFile As String, destinationFile As String, params As CopyAudioFileParams, silentMode As Boolean) As CopyResultEnum
            Dim format = params?.DestinationFormat
            ' This early return is outside the Try, so neither the start event nor the end event
            ' is raised for it.
            If format Is Nothing OrElse format.FormatType <> MyriadMediaEngineCore6.AudioFormat.FormatTypeEnum.wav Then Return CopyResultEnum.Failed
            Try
                ' Once the Try is entered, the Finally raises the end event on every path,
                ' including cancelling here.
                If Not OnAddAudioStart() Then Return CopyResultEnum.UserCancelled
                Using reader = MultimediaMethods.OpenAudioFile(sourceFile)
                    Dim samples As ISampleProvider = reader.ToSampleProvider()
                    ' Channels are matched before the rate, so the resampler works on the
                    ' destination's channel count; only mono to stereo and stereo to mono are
                    ' converted.
                    If samples.WaveFormat.Channels = 1 AndAlso format.Channels = 2 Then samples = New MonoToStereoSampleProvider(samples)
                    If samples.WaveFormat.Channels = 2 AndAlso format.Channels = 1 Then samples = New StereoToMonoSampleProvider(samples)
                    If samples.WaveFormat.SampleRate <> format.SampleRate Then samples = New WdlResamplingSampleProvider(samples, format.SampleRate)
                    ' The written file is always 16-bit, whatever bit rate the destination format
                    ' gives.
                    Dim pcm = samples.ToWaveProvider16()
                    ' Progress is measured against the source reader's byte length, with a floor
                    ' of 1 so an empty source cannot divide by zero.
                    Dim total = Math.Max(1L, reader.Length)
                    Using writer As New WaveFileWriter(destinationFile, pcm.WaveFormat)
                        ' The buffer holds one second of output, e.g. 44100 Hz stereo 16-bit gives
                        ' 44100 × 2 × 2 = 176400 bytes.
                        Dim buffer(pcm.WaveFormat.AverageBytesPerSecond - 1) As Byte
                        Dim read = pcm.Read(buffer, 0, buffer.Length)
                        While read > 0
                            writer.Write(buffer, 0, read)
                            ' Progress is the source position over its length, e.g. 2 MB read of 8
                            ' MB gives 25; on cancel the Using blocks close both files.
                            If Not OnAddAudioProgress(100.0 * reader.Position / total) Then Return CopyResultEnum.UserCancelled
                            read = pcm.Read(buffer, 0, buffer.Length)
                        End While
                    End Using
                End Using
                Return CopyResultEnum.Successful
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Runtime.InteropServices.COMException
                ___BRDebug.ReportError("copying the audio file " & sourceFile, ex, silentMode)
                Return CopyResultEnum.Failed
            Finally
                OnAddAudioEnd()
            End Try
        End Function

        ''' <summary>
        ''' Finds where an item's extro starts: after the last tenth of a second (up to mediaEnd, or
        ''' the end of the file when that is zero) whose loudest sample, raised by gainDb, reaches
        ''' thresholdDb. Zero when no part of the audio does.
        ''' </summary>
        Public Function AutoFindExtroBydB(fileName As String, mediaEnd As TimeSpan, thresholdDb As Single, gainDb As Single?, ByRef extroStart As TimeSpan) As CopyResultEnum
            extroStart = TimeSpan.Zero
            Try
                If Not OnScanAudioStart() Then Return CopyResultEnum.UserCancelled
                Using reader = MultimediaMethods.OpenAudioFile(fileName)
                    Dim samples = reader.ToSampleProvider()
                    ' One block is a tenth of a second of interleaved samples, e.g. 44100 Hz
                    ' stereo gives 4410 × 2 = 8820 samples.
                    Dim blockLength = samples.WaveFormat.SampleRate \ 10 * samples.WaveFormat.Channels
                    ' Lowering the threshold by the gain is the same as raising the samples by it:
                    ' -30 dB with 6 dB gain gives 10^(-36/20) ≈ 0.0158 of full scale.
                    Dim threshold = Math.Pow(10, (thresholdDb - If(gainDb, 0)) / 20)
                    Dim scanEnd = If(mediaEnd > TimeSpan.Zero, mediaEnd, reader.TotalTime)
                    Dim buffer(blockLength - 1) As Single
                    Dim position = TimeSpan.Zero
                    Dim read = samples.Read(buffer, 0, blockLength)
                    While read > 0 AndAlso position < scanEnd
                        ' Position is advanced first, so it marks the end of the current block:
                        ' 8820 stereo samples at 44100 Hz add 0.1 s.
                        position += TimeSpan.FromSeconds(read / samples.WaveFormat.Channels / samples.WaveFormat.SampleRate)
                        For i As Integer = 0 To read - 1
                            ' Each loud block moves extroStart to its end, clamped to scanEnd, so
                            ' it ends at the last loud block; one loud sample is enough to stop
                            ' checking the block.
                            If Math.Abs(buffer(i)) >= threshold Then extroStart = If(position < scanEnd, position, scanEnd) : Exit For
                        Next
                        ' The 0.001 s floor keeps zero-length audio from dividing by zero.
                        If Not OnScanAudioProgress(100 * position.TotalSeconds / Math.Max(0.001, scanEnd.TotalSeconds)) Then Return CopyResultEnum.UserCancelled
                        read = samples.Read(buffer, 0, blockLength)
                    End While
                End Using
                Return CopyResultEnum.Successful
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Runtime.InteropServices.COMException
                ' Scan errors are reported silently, while the copy follows its caller's
                ' silentMode.
                ___BRDebug.ReportError("finding the extro of " & fileName, ex, True)
                Return CopyResultEnum.Failed
            End Try
        End Function
    End Class
End Namespace

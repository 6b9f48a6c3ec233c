Imports System.IO
Imports NAudio.Wave
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.Multimedia6
    Partial Public NotInheritable Class MultimediaMethods
        ''' <summary>A reader of an audio file: WAV files here, other formats through Windows' Media Foundation.</summary>
        Friend Shared Function OpenAudioFile(fileName As String) As WaveStream
            If Path.GetExtension(fileName).Equals(".wav", StringComparison.OrdinalIgnoreCase) Then Return New WaveFileReader(fileName)
            Return New MediaFoundationReader(fileName)
        End Function

        ''' <summary>The length of an audio file's audio; Nothing when it can't be read.</summary>
        Public Shared Function ReadAudioFileLength(fileName As String) As TimeSpanResult
            Try
                Using reader = OpenAudioFile(fileName)
                    Return New TimeSpanResult(reader.TotalTime)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The format of an audio file's audio; Nothing when it can't be read.</summary>
        Public Shared Function ReadAudioFormatFromAudioFile(fileName As String) As AudioFormat
            Try
                Using reader = OpenAudioFile(fileName)
                    Return New AudioFormat With {.FormatType = GetAudioFormatTypeFromFileExtension(fileName), .SampleRate = reader.WaveFormat.SampleRate,
                                                 .Channels = reader.WaveFormat.Channels, .BitRate = reader.WaveFormat.AverageBytesPerSecond * 8 \ 1000}
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The audio format a file's extension names; Unknown for any other.</summary>
        Public Shared Function GetAudioFormatTypeFromFileExtension(fileName As String) As AudioFormat.FormatTypeEnum
            Select Case Path.GetExtension(If(fileName, "")).ToLowerInvariant()
                Case ".wav" : Return AudioFormat.FormatTypeEnum.wav
                Case ".mp3" : Return AudioFormat.FormatTypeEnum.mp3
                Case ".mp2" : Return AudioFormat.FormatTypeEnum.mp2
                Case ".ogg" : Return AudioFormat.FormatTypeEnum.ogg
                Case ".opus" : Return AudioFormat.FormatTypeEnum.opus
                Case ".rad" : Return AudioFormat.FormatTypeEnum.rad
                Case Else : Return AudioFormat.FormatTypeEnum.Unknown
            End Select
        End Function

        ''' <summary>
        ''' Writes a short WAV file (a tenth of a second of silence) in the format's sample rate and
        ''' channels, with the format's WAV tag, for an editor to take its format from. False
        ''' (reported unless silent) when it can't be written.
        ''' </summary>
        Public Shared Function CreateAudioFile(fileName As String, format As AudioFormat, silentMode As Boolean) As Boolean
            Try
                Dim outputFormat As WaveFormat = If(format.WavFormatTag = AudioFormat.WavFormatTagsEnum.PCM,
                                    New WaveFormat(format.SampleRate, 16, format.Channels),
                                    WaveFormat.CreateCustomFormat(CType(format.WavFormatTag, WaveFormatEncoding), format.SampleRate, format.Channels, format.BitRate * 125, 1, 0))
                Using writer As New WaveFileWriter(fileName, outputFormat)
                    Dim silence(Math.Max(1, outputFormat.AverageBytesPerSecond \ 10) - 1) As Byte
                    writer.Write(silence, 0, silence.Length)
                End Using
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                ___BRDebug.ReportError("writing the audio file " & fileName, ex, silentMode)
                Return False
            End Try
        End Function
    End Class
End Namespace

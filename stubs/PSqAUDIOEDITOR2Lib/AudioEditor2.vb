' Stand-in for the PSQ audio editor ActiveX control's editor object (vendor COM, not served; no COM and no sound card here):
' a buffer of the format New gives, filled from the files pasted into it and saved (WAV, or MP3 where Windows has an
' encoder) through the served NAudio, with the settings it is handed; it records, plays and transforms no audio.
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace PSqAUDIOEDITOR2Lib
    Public Enum BitsPerSampleConstants
        Bits8 = 8
        Bits16 = 16
    End Enum

    Public Enum FormatTypeConstants
        Wave = 1
        Mp3 = 2
        OggVorbis = 6
        Mp2 = 12
    End Enum

    Public Enum BitrateConstants
        Auto = 0
    End Enum

    Public Enum PlayTypeConstants
        All = 0
        FromCursor = 1
    End Enum

    Public Enum TrimConstants
        Top = 0
        Tail = 1
    End Enum

    Public Enum RecordTypeConstants
        Insert = 1
    End Enum

    Public Class AudioEditor2Colors
        Public Property PlayCursor As Integer
        Public Property Cursor As Integer
        Public Property DigitalWaveform As Integer
        Public Property AnalogWaveform As Integer
        Public Property SelectDigitalWaveform As Integer
        Public Property SelectAnalogWaveform As Integer
        Public Property Background As Integer
        Public Property Scales As Integer
        Public Property Font As Integer
        Public Property SelectBackground As Integer
        Public Property RangeMarkerBackground As Integer
    End Class

    Public Class AudioEditor2Scale
        Public Property Type As Integer
        Public Property Grid As Boolean
        Public Property Font As stdole.StdFont
    End Class

    Public Class AudioEditor2Device
        Public Property Num As Short
        Public Property Name As String = ""
    End Class

    Public Class AudioEditor2Transform
        Public Property SmoothEnabled As Boolean
        Public Property SmoothTime As Integer

        ''' <summary>
        ''' Normalize, Trim and Compressor have empty bodies here, so the buffer's samples stay as
        ''' they were; the control's own transforms change the audio.
        ''' </summary>
        Public Sub Normalize(level As Single, allChannels As Boolean)
        End Sub

        Public Sub Trim(thresholdDb As Integer, margin As Integer, trimType As TrimConstants)
        End Sub

        Public Sub Compressor(thresholdDb As Single, percent As Integer, attackMs As Integer)
        End Sub
    End Class

    ''' <summary>The buffer's length, cursor and selection, in samples.</summary>
    Public Class AudioEditor2Position
        Friend Property Frequency As Integer = 44100
        Public Property TotalSamples As Integer
        Public Property CurrentPosition As Integer
        Public Property StartSelect As Integer
        Public Property EndSelect As Integer
        Public Property Selected As Boolean

        Public Function SecToSamples(seconds As Double) As Integer
            Return CInt(seconds * Frequency)
        End Function
    End Class

    Public Class AudioEditor2Markers
        Public Property Count As Integer
        Public Property Num As Integer

        Public Sub Delete()
            If Count > 0 Then Count -= 1
        End Sub
    End Class

    Public Class AudioEditor2FileInfo
        Public Property SaveExtraInfoEnabled As Boolean
        Public Property Frequency As Integer = 44100
        Public Property Channels As Short = 2
    End Class

    Public Class AudioEditor2LameEnc
        Public Property Bitrate As BitrateConstants
        Public Property Channels As Integer
        Public Property Frequency As Integer
    End Class

    ''' <summary>The format the next Save writes: its sample rate, channels and bit rate (kbit/s).</summary>
    Public Class AudioEditor2FileFormat
        Friend Property Frequency As Integer = 44100
        Friend Property Channels As Integer = 2
        Friend Property Bitrate As Integer

        ''' <summary>
        ''' bitsPerSample is ignored here: Save always writes 16-bit PCM, so Bits8 yields no 8-bit
        ''' file as the control's own setting would.
        ''' </summary>
        Public Sub SetFormatPCM(frequency As Integer, channels As Integer, bitsPerSample As BitsPerSampleConstants)
            Me.Frequency = frequency
            Me.Channels = channels
        End Sub

        Public Sub SetFormatLikeSample(fileName As String)
            Using reader As New WaveFileReader(fileName)
                SetFormatPCM(reader.WaveFormat.SampleRate, reader.WaveFormat.Channels, BitsPerSampleConstants.Bits16)
            End Using
        End Sub

        Public Sub SetFormatMP3Ex(encoder As AudioEditor2LameEnc)
            SetFormatMP2(encoder.Frequency, encoder.Bitrate, encoder.Channels)
        End Sub

        Public Sub SetFormatMP2(frequency As Integer, bitrate As BitrateConstants, channels As Integer)
            SetFormatPCM(frequency, channels, BitsPerSampleConstants.Bits16)
            Me.Bitrate = bitrate
        End Sub

        Public Sub SetFormatOggVorbis(frequency As Integer, channels As Integer, bitrate As BitrateConstants, minimumBitrate As BitrateConstants, maximumBitrate As BitrateConstants, quality As Short)
            SetFormatMP2(frequency, bitrate, channels)
        End Sub
    End Class

    Public Class AudioEditor2Recorder
        Public Property AccuEnabled As Boolean
        Public Property AccuAttackTime As Integer
        Public Property AccuAttackLevel As Integer
        Public Property AccuReleaseLevel As Integer
        Public Property AccuReleaseTime As Integer
    End Class

    Public Class AudioEditor2
        Public ReadOnly Property Colors As New AudioEditor2Colors
        Public ReadOnly Property ScaleX As New AudioEditor2Scale
        Public ReadOnly Property ScaleY As New AudioEditor2Scale
        Public ReadOnly Property Transform As New AudioEditor2Transform
        Public ReadOnly Property DeviceInput As New AudioEditor2Device
        Public ReadOnly Property DeviceOutput As New AudioEditor2Device
        Public ReadOnly Property Position As New AudioEditor2Position
        Public ReadOnly Property Markers As New AudioEditor2Markers
        Public ReadOnly Property FileInfo As New AudioEditor2FileInfo
        Public ReadOnly Property FileFormat As New AudioEditor2FileFormat
        Public ReadOnly Property Recorder As New AudioEditor2Recorder
        Public Property MarkerMouseEventEnabled As Boolean
        Public Property TempDirectory As String
        ''' <summary>The buffer's audio: its samples, channel after channel, TotalSamples frames of them.</summary>
        Private ReadOnly _Samples As New List(Of Single)

        ''' <summary>Starts an empty buffer of this format.</summary>
        Public Sub [New](frequency As Integer, channels As Integer)
            FileInfo.Frequency = frequency
            FileInfo.Channels = CShort(channels)
            Position.Frequency = frequency
            Close()
        End Sub

        Public Sub Close()
            Position.TotalSamples = 0
            Position.CurrentPosition = 0
            Position.StartSelect = 0
            Position.EndSelect = 0
            Position.Selected = False
            Markers.Count = 0
            _Samples.Clear()
        End Sub

        ''' <summary>Writes the buffer (or its selection) in the format FileFormat was given: WAV (16 bit), or MP3 through Windows' encoder.</summary>
        Public Sub Save(fileName As String, selectionOnly As Boolean, formatType As FormatTypeConstants)
            Dim first = If(selectionOnly AndAlso Position.Selected, Position.StartSelect, 0)
            Dim last = If(selectionOnly AndAlso Position.Selected, Position.EndSelect, Position.TotalSamples)
            Dim bytes((last - first) * FileInfo.Channels * 4 - 1) As Byte
            Buffer.BlockCopy(_Samples.ToArray, first * FileInfo.Channels * 4, bytes, 0, bytes.Length)
            Dim source As New RawSourceWaveStream(bytes, 0, bytes.Length, WaveFormat.CreateIeeeFloatWaveFormat(FileInfo.Frequency, FileInfo.Channels))
            Dim pcm = Convert(source.ToSampleProvider, FileFormat.Frequency, FileFormat.Channels).ToWaveProvider16
            Select Case formatType
                Case FormatTypeConstants.Wave
                    WaveFileWriter.CreateWaveFile(fileName, pcm)
                Case FormatTypeConstants.Mp3
                    MediaFoundationEncoder.EncodeToMp3(pcm, fileName, If(FileFormat.Bitrate > 0, FileFormat.Bitrate * 1000, 192000))
                ' Ogg Vorbis and MP2 throw here, so a save in those formats fails, though the
                ' control lists them as format types it can write.
                Case Else
                    Throw New NotSupportedException($"No {formatType} encoder is at hand.")
            End Select
        End Sub

        ''' <summary>Inserts the file's audio, in the buffer's format, at the cursor.</summary>
        Public Sub PasteFromFile(fileName As String)
            Dim samples As New List(Of Single)
            Using reader As WaveStream = If(IO.Path.GetExtension(fileName).Equals(".wav", StringComparison.OrdinalIgnoreCase), New WaveFileReader(fileName), New MediaFoundationReader(fileName))
                Dim provider = Convert(reader.ToSampleProvider, FileInfo.Frequency, FileInfo.Channels)
                Dim block(FileInfo.Frequency * FileInfo.Channels - 1) As Single
                Dim read = provider.Read(block, 0, block.Length)
                While read > 0
                    samples.AddRange(block.Take(read))
                    read = provider.Read(block, 0, block.Length)
                End While
            End Using
            _Samples.InsertRange(Math.Min(Position.CurrentPosition, Position.TotalSamples) * FileInfo.Channels, samples)
            Position.TotalSamples = _Samples.Count \ FileInfo.Channels
        End Sub

        Private Shared Function Convert(samples As ISampleProvider, frequency As Integer, channels As Integer) As ISampleProvider
            If samples.WaveFormat.Channels = 1 AndAlso channels = 2 Then samples = New MonoToStereoSampleProvider(samples)
            If samples.WaveFormat.Channels = 2 AndAlso channels = 1 Then samples = New StereoToMonoSampleProvider(samples)
            If samples.WaveFormat.SampleRate <> frequency Then samples = New WdlResamplingSampleProvider(samples, frequency)
            Return samples
        End Function

        Public Sub DeleteSelect()
            If Not Position.Selected Then Return
            _Samples.RemoveRange(Position.StartSelect * FileInfo.Channels, (Position.EndSelect - Position.StartSelect) * FileInfo.Channels)
            Position.TotalSamples = _Samples.Count \ FileInfo.Channels
            Position.CurrentPosition = Position.StartSelect
            Position.Selected = False
        End Sub

        Public Sub ZoomFull()
        End Sub

        ''' <summary>
        ''' Records nothing here, so the buffer and TotalSamples are left as they were, unlike the
        ''' control, which inserts recorded audio.
        ''' </summary>
        Public Sub Record(recordType As RecordTypeConstants)
        End Sub
    End Class
End Namespace

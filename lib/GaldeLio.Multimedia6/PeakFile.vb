Imports System.IO
Imports NAudio.Wave

Namespace GaldeLio.Multimedia6
    ''' <summary>
    ''' The waveform of an audio file: the loudest sample of each block of SamplesPerPeak frames,
    ''' per channel, kept beside the audio in a peak file so the editors need not scan it again.
    ''' </summary>
    Public Class PeakFile
        ''' <summary>
        ''' Tells how a read or scan of peaks ended.
        ''' </summary>
        Public Enum PeakFileErrorEnum
            No_Error
            File_Not_Found
            Invalid_File
            Read_Error
        End Enum

        ''' <summary>
        ''' AudioNumberSamples counts frames (samples per channel); SamplesPerPeak stays 256 unless
        ''' a read peak file gives another value.
        ''' </summary>
        Public Class PeakFileHeader
            Public Property SampleRate As Integer
            Public Property Channels As Integer
            Public Property AudioNumberSamples As Long
            Public Property SamplesPerPeak As Integer = 256
        End Class

        ''' <summary>
        ''' This is the first Int32 of each peak file; a file that starts with anything else is
        ''' rejected as Invalid_File.
        ''' </summary>
        Private Const MAGIC As Integer = &H364B504D ' "MPK6"

        ''' <summary>
        ''' Replaced together with Peaks only after a whole read or scan, so the two agree on the
        ''' channel count.
        ''' </summary>
        Public Property CurrentHeader As New PeakFileHeader
        ''' <summary>Peaks(block, channel): 0 to 32767.</summary>
        Public Property Peaks As Short(,) = New Short(-1, -1) {}
        ''' <summary>
        ''' True only while ReadAudioPeakFile scans the audio; the Finally clears it even when the
        ''' scan throws.
        ''' </summary>
        Public Property Scanning As Boolean

        ''' <summary>The peak file of an audio file; "" when there is no audio file name.</summary>
        Public Shared Function GetPeakFilename(mediaLocation As String) As String
            If String.IsNullOrWhiteSpace(mediaLocation) Then Return ""
            ' The peak file sits beside the audio with its extension replaced, e.g. song.mp3 gives
            ' song.pk.
            Return Path.ChangeExtension(mediaLocation, ".pk")
        End Function

        Public Function ReadPeakFile(filename As String) As PeakFileErrorEnum
            If Not File.Exists(filename) Then Return PeakFileErrorEnum.File_Not_Found
            Try
                Using reader As New BinaryReader(File.OpenRead(filename))
                    ' Little-endian layout: Int32 magic, sample rate and channels, Int64 frame
                    ' count, Int32 SamplesPerPeak and block count, then Int16 peaks, block by
                    ' block, channels within each block.
                    If reader.ReadInt32() <> MAGIC Then Return PeakFileErrorEnum.Invalid_File
                    Dim header As New PeakFileHeader With {.SampleRate = reader.ReadInt32(), .Channels = reader.ReadInt32(),
                        .AudioNumberSamples = reader.ReadInt64(), .SamplesPerPeak = reader.ReadInt32()}
                    Dim blocks As Integer = reader.ReadInt32()
                    ' These checks keep the array bounds below from going negative; a block count
                    ' of zero gives an empty array.
                    If header.Channels < 1 OrElse header.SamplesPerPeak < 1 OrElse blocks < 0 Then Return PeakFileErrorEnum.Invalid_File
                    Dim peaks(blocks - 1, header.Channels - 1) As Short
                    ' A file shorter than its block count ends in an EndOfStreamException, which
                    ' is an IOException and returns Read_Error.
                    For block As Integer = 0 To blocks - 1
                        For channel As Integer = 0 To header.Channels - 1
                            peaks(block, channel) = reader.ReadInt16()
                        Next
                    Next
                    ' Fields are set only after every peak is read, so a failed read leaves the
                    ' previous peaks in place.
                    CurrentHeader = header
                    Me.Peaks = peaks
                End Using
                Return PeakFileErrorEnum.No_Error
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return PeakFileErrorEnum.Read_Error
            End Try
        End Function

        ''' <summary>
        ''' Reads the audio file's peak file, or scans the audio and writes it when there is none,
        ''' it is older than the audio, or rescan is set.
        ''' </summary>
        Public Function ReadAudioPeakFile(audioFilename As String, rescan As Boolean) As PeakFileErrorEnum
            If Not File.Exists(audioFilename) Then Return PeakFileErrorEnum.File_Not_Found
            Dim peakFilename As String = GetPeakFilename(audioFilename)
            ' Reuse needs rescan off and a peak file written no earlier than the audio; a peak
            ' file that fails to read falls through to a new scan.
            If Not rescan AndAlso File.Exists(peakFilename) AndAlso File.GetLastWriteTimeUtc(peakFilename) >= File.GetLastWriteTimeUtc(audioFilename) Then
                If ReadPeakFile(peakFilename) = PeakFileErrorEnum.No_Error Then Return PeakFileErrorEnum.No_Error
            End If
            Scanning = True
            Try
                ScanAudio(audioFilename)
                ' The new peaks are written so the next call can reuse them.
                WritePeakFile(peakFilename)
                Return PeakFileErrorEnum.No_Error
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidDataException
                Return PeakFileErrorEnum.Read_Error
            Finally
                Scanning = False
            End Try
        End Function

        Private Sub ScanAudio(audioFilename As String)
            ' WAV files are read here; other formats through Windows' Media Foundation.
            Using stream As WaveStream = If(Path.GetExtension(audioFilename).Equals(".wav", StringComparison.OrdinalIgnoreCase),
                                            New WaveFileReader(audioFilename), CType(New MediaFoundationReader(audioFilename), WaveStream))
                Dim reader As ISampleProvider = stream.ToSampleProvider()
                Dim header As New PeakFileHeader With {.SampleRate = reader.WaveFormat.SampleRate, .Channels = reader.WaveFormat.Channels}
                ' A block is SamplesPerPeak frames of interleaved samples, e.g. 256 × 2 = 512
                ' floats for stereo.
                Dim blockLength As Integer = header.SamplesPerPeak * header.Channels
                Dim blocks As New List(Of Short())
                Dim buffer(blockLength - 1) As Single
                Dim read As Integer = reader.Read(buffer, 0, blockLength)
                While read > 0
                    Dim peak(header.Channels - 1) As Short
                    For i As Integer = 0 To read - 1
                        ' The absolute sample, clipped at full scale, is scaled to 0–32767; e.g.
                        ' 0.5 gives 16383.5, which CShort rounds to 16384.
                        Dim level As Short = CShort(Math.Min(1.0F, Math.Abs(buffer(i))) * Short.MaxValue)
                        ' Samples are interleaved, so i Mod Channels gives the sample's channel.
                        If level > peak(i Mod header.Channels) Then peak(i Mod header.Channels) = level
                    Next
                    ' A final short block still gives a peak, so blocks = frames / SamplesPerPeak,
                    ' rounded up.
                    blocks.Add(peak)
                    ' This counts frames, not samples: 512 stereo floats add 256.
                    header.AudioNumberSamples += read \ header.Channels
                    read = reader.Read(buffer, 0, blockLength)
                End While
                Dim peaks(blocks.Count - 1, header.Channels - 1) As Short
                For block As Integer = 0 To blocks.Count - 1
                    For channel As Integer = 0 To header.Channels - 1
                        peaks(block, channel) = blocks(block)(channel)
                    Next
                Next
                CurrentHeader = header
                Me.Peaks = peaks
            End Using
        End Sub

        Private Sub WritePeakFile(filename As String)
            Using writer As New BinaryWriter(File.Create(filename))
                writer.Write(MAGIC)
                writer.Write(CurrentHeader.SampleRate)
                writer.Write(CurrentHeader.Channels)
                writer.Write(CurrentHeader.AudioNumberSamples)
                writer.Write(CurrentHeader.SamplesPerPeak)
                ' The block count comes before the peaks, in the order ReadPeakFile reads them.
                writer.Write(Peaks.GetLength(0))
                For block As Integer = 0 To Peaks.GetLength(0) - 1
                    For channel As Integer = 0 To Peaks.GetLength(1) - 1
                        writer.Write(Peaks(block, channel))
                    Next
                Next
            End Using
        End Sub
    End Class
End Namespace

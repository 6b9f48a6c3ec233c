Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class AudioFormat
        ''' <summary>Sample rates, valued in Hz.</summary>
        Public Enum SamplerateEnum
            ''' <summary>
            ''' Each member's value is its rate in Hz, so converting it to Integer gives the rate:
            ''' rate22050 gives 22050.
            ''' </summary>
            rate8000 = 8000
            rate11025 = 11025
            rate16000 = 16000
            rate22050 = 22050
            rate32000 = 32000
            rate44100 = 44100
            rate48000 = 48000
        End Enum

        ''' <summary>Bit rates of compressed formats, valued in kbit/s.</summary>
        Public Enum BitRateEnum
            rate64 = 64
            rate96 = 96
            rate128 = 128
            rate192 = 192
            rate256 = 256
            rate320 = 320
        End Enum

        ''' <summary>The coding a WAV file's format tag names.</summary>
        Public Enum WavFormatTagsEnum
            PCM = 1
            MPEG = 80
        End Enum

        ''' <summary>
        ''' Stored as a plain Integer in Hz; the second constructor stores a SamplerateEnum's value,
        ''' so rate48000 is kept as 48000.
        ''' </summary>
        Public Property SampleRate As Integer = 44100
        Public Property Channels As Integer = 2
        ''' <summary>In kbit/s, for compressed formats.</summary>
        Public Property BitRate As Integer = 256
        Public Property WavFormatTag As WavFormatTagsEnum = WavFormatTagsEnum.PCM

        ''' <summary>
        ''' Keeps the defaults: 44100 Hz, 2 channels, 256 kbit/s, the PCM tag and FormatType wav,
        ''' the enum's 0.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' WavFormatTag is not a parameter and stays PCM; a BitRateEnum value is stored as its
        ''' kbit/s number, for example 320.
        ''' </summary>
        Public Sub New(formatType As FormatTypeEnum, sampleRate As SamplerateEnum, channels As Integer, Optional bitRate As BitRateEnum = BitRateEnum.rate256)
            Me.FormatType = formatType
            Me.SampleRate = sampleRate
            Me.Channels = channels
            Me.BitRate = bitRate
        End Sub

        ''' <summary>
        ''' Copies all five properties onto this instance; a Nothing source leaves it unchanged.
        ''' </summary>
        Public Sub CopyFrom(other As AudioFormat)
            If other Is Nothing Then Return
            FormatType = other.FormatType
            SampleRate = other.SampleRate
            Channels = other.Channels
            BitRate = other.BitRate
            WavFormatTag = other.WavFormatTag
        End Sub
    End Class
End Namespace

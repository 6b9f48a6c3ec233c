' Stand-in for the PSQ audio editor ActiveX control's editor object (vendor COM, not served; no COM and no sound card here):
' it holds an empty buffer of the format New gives and the settings it is handed; it records, plays, reads and writes no audio.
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

    Public Class AudioEditor2FileFormat
        Public Sub SetFormatPCM(frequency As Integer, channels As Integer, bitsPerSample As BitsPerSampleConstants)
        End Sub

        Public Sub SetFormatLikeSample(fileName As String)
        End Sub

        Public Sub SetFormatMP3Ex(encoder As AudioEditor2LameEnc)
        End Sub

        Public Sub SetFormatMP2(frequency As Integer, bitrate As BitrateConstants, channels As Integer)
        End Sub

        Public Sub SetFormatOggVorbis(frequency As Integer, channels As Integer, bitrate As BitrateConstants, minimumBitrate As BitrateConstants, maximumBitrate As BitrateConstants, quality As Short)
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
        End Sub

        Public Sub Save(fileName As String, selectionOnly As Boolean, formatType As FormatTypeConstants)
        End Sub

        Public Sub PasteFromFile(fileName As String)
        End Sub

        Public Sub DeleteSelect()
        End Sub

        Public Sub ZoomFull()
        End Sub

        Public Sub Record(recordType As RecordTypeConstants)
        End Sub
    End Class
End Namespace

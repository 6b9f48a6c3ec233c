Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' Where an item stands in a station's log: its hour (the sequence base, the UTC hour written as
    ''' yyyyMMddHH; 0 is none), its place in that hour and, where given, its reference.
    ''' </summary>
    Public Structure LogItemSequence
        Public Property SequenceBase As Integer
        Public Property SequenceIndex As Integer
        Public Property Reference As Integer

        Public Sub New(sequenceBase As Integer, sequenceIndex As Integer, Optional reference As Integer = 0)
            Me.SequenceBase = sequenceBase
            Me.SequenceIndex = sequenceIndex
            Me.Reference = reference
        End Sub

        Public Shared Function GetSequenceBaseFromUtcDateTime(utc As Date) As Integer
            Return CInt(utc.ToString("yyyyMMddHH", Globalization.CultureInfo.InvariantCulture))
        End Function

        Public Shared Function GetUtcDateTimeFromSequenceBase(sequenceBase As Integer) As Date
            Return Date.SpecifyKind(Date.ParseExact(sequenceBase.ToString(Globalization.CultureInfo.InvariantCulture), "yyyyMMddHH", Globalization.CultureInfo.InvariantCulture), DateTimeKind.Utc)
        End Function
    End Structure
End Namespace

Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        Private Const PART_HUNDREDTHS As Integer = 1
        Private Const PART_SECS As Integer = 2
        Private Const PART_MINS As Integer = 4
        Private Const PART_HOURS As Integer = 8
        Private Const PART_MILLISECONDS As Integer = 16
        Private Const PART_LEADING_ZEROES As Integer = 4096

        ''' <summary>
        ''' The time with the parts a TrimTimeParts value selects (its bits: 1 hundredths, 2 seconds,
        ''' 4 minutes, 8 hours, 16 milliseconds, 4096 leading zeroes), e.g. 1:02 for 62 seconds as
        ''' minutes and seconds, or 01:02 with leading zeroes. The leftmost part holds all larger
        ''' units and is padded only with leading zeroes.
        ''' </summary>
        Public Function TrimmedTime(time As TimeSpan, parts As Integer) As String
            Dim sign = If(time < TimeSpan.Zero, "-", "")
            Dim ticks = Math.Abs(time.Ticks)
            Dim units As New List(Of Tuple(Of Integer, Long))
            If (parts And PART_HOURS) <> 0 Then units.Add(Tuple.Create(PART_HOURS, TimeSpan.TicksPerHour))
            If (parts And PART_MINS) <> 0 Then units.Add(Tuple.Create(PART_MINS, TimeSpan.TicksPerMinute))
            If (parts And PART_SECS) <> 0 OrElse units.Count = 0 Then units.Add(Tuple.Create(PART_SECS, TimeSpan.TicksPerSecond))
            Dim leadingZeroes = (parts And PART_LEADING_ZEROES) <> 0
            Dim text As New Text.StringBuilder(sign)
            For i = 0 To units.Count - 1
                Dim value = ticks \ units(i).Item2
                ticks -= value * units(i).Item2
                If i > 0 Then text.Append(":"c)
                text.Append(value.ToString(If(i = 0 AndAlso Not leadingZeroes, "0", "00"), Globalization.CultureInfo.InvariantCulture))
            Next
            If (parts And PART_MILLISECONDS) <> 0 Then
                text.Append("." & (ticks \ TimeSpan.TicksPerMillisecond).ToString("000", Globalization.CultureInfo.InvariantCulture))
            ElseIf (parts And PART_HUNDREDTHS) <> 0 Then
                text.Append("." & (ticks \ (TimeSpan.TicksPerMillisecond * 10)).ToString("00", Globalization.CultureInfo.InvariantCulture))
            End If
            Return text.ToString
        End Function
    End Module
End Namespace

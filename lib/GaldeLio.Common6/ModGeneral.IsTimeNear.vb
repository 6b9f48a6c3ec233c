Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>Whether the two times lie less than toleranceSeconds apart.</summary>
        Public Function IsTimeNear(time1 As TimeSpan, time2 As TimeSpan, toleranceSeconds As Double) As Boolean
            Return Math.Abs((time1 - time2).TotalSeconds) < toleranceSeconds
        End Function
    End Module
End Namespace

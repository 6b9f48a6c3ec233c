Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>True when the two times are at most toleranceSeconds apart.</summary>
        Public Function IsTimeNear(first As TimeSpan, second As TimeSpan, toleranceSeconds As Double) As Boolean
            Return Math.Abs((first - second).TotalSeconds) <= toleranceSeconds
        End Function
    End Module
End Namespace

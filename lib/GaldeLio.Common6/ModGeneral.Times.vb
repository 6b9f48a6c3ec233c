Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        Public Function Min(a As TimeSpan, b As TimeSpan) As TimeSpan
            ' When the two are equal, b is returned, which holds the same value.
            Return If(a < b, a, b)
        End Function

        Public Function Max(a As TimeSpan, b As TimeSpan) As TimeSpan
            Return If(a > b, a, b)
        End Function

        ''' <summary>True when the two times are at most seconds apart.</summary>
        Public Function IsTimeNear(first As TimeSpan, second As TimeSpan, seconds As Double) As Boolean
            ' The absolute difference makes the order of the arguments irrelevant. For example, 10
            ' s and 12.5 s with seconds 3 give True.
            Return Math.Abs((first - second).TotalSeconds) <= seconds
        End Function
    End Module
End Namespace

Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>True when the two numbers are at most tolerance apart.</summary>
        Public Function IsNumberNear(first As Double, second As Double, tolerance As Double) As Boolean
            Return Math.Abs(first - second) <= tolerance
        End Function
    End Module
End Namespace

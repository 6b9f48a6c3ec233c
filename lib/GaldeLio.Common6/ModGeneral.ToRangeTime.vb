Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>The time held within minimum and maximum.</summary>
        <Extension>
        Public Function ToRange(value As TimeSpan, minimum As TimeSpan, maximum As TimeSpan) As TimeSpan
            ' The minimum is tested first, so when minimum exceeds maximum a low value returns
            ' minimum. For example, 5 s within 0 to 3 s gives 3 s.
            Return If(value < minimum, minimum, If(value > maximum, maximum, value))
        End Function
    End Module
End Namespace

Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>IsInRange for a whole number, so that value.IsInRange(minimum, maximum) reads on an Integer too.</summary>
        <Extension>
        Public Function IsInRange(value As Integer, minimum As Integer, maximum As Integer) As Boolean
            Return value >= minimum AndAlso value <= maximum
        End Function
    End Module
End Namespace

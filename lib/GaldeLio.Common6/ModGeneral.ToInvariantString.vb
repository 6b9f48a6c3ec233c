Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>The value as text, the same on every machine.</summary>
        <Extension>
        Public Function ToInvariantString(value As IConvertible) As String
            Return value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace

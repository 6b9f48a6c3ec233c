Namespace GaldeLio.Common6
    ''' <summary>Named values of any kind, as kept in the programs' XML and JSON settings.</summary>
    Public Class XMLObjectDictionary
        Inherits Dictionary(Of String, Object)

        ''' <summary>The value under the key as text; Nothing when there is none.</summary>
        Protected Function GetText(key As String) As String
            Dim value As Object = Nothing
            Return If(TryGetValue(key, value), CStr(value), Nothing)
        End Function
    End Class
End Namespace

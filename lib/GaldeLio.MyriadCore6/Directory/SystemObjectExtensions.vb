Imports System.Runtime.CompilerServices

Namespace GaldeLio.MyriadCore6
    ''' <summary>Lookups that hand back the found object as the system object it is.</summary>
    Public Module SystemObjectExtensions
        <Extension>
        Public Function TryGetValue(Of TKey, TValue As Directory.SystemObject)(objects As Dictionary(Of TKey, TValue), key As TKey, ByRef value As Directory.SystemObject) As Boolean
            Dim found As TValue = Nothing
            Dim result = objects.TryGetValue(key, found)
            value = found
            Return result
        End Function
    End Module
End Namespace

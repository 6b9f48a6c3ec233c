Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Principal

Namespace GaldeLio.Common6
    ''' <summary>
    ''' General helpers: files, command line sections, the application title and collections.
    ''' </summary>
    <HideModuleName>
    Public Module ___BRGeneral
        Public Function CheckFileExists(fileName As String) As Boolean
            Return Not String.IsNullOrEmpty(fileName) AndAlso IO.File.Exists(fileName)
        End Function

        ''' <summary>
        ''' Returns the text that follows key and the separator in source, up to the terminator
        ''' (or the end), or "" when key is not there.
        ''' </summary>
        Public Function GetStringSection2(source As String, key As String, separator As String, caseSensitive As Boolean, terminator As String, trimResult As Boolean) As String
            Dim comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim start = If(source, "").IndexOf(key, comparison)
            If start < 0 Then Return ""
            start = source.IndexOf(separator, start + key.Length, comparison)
            If start < 0 Then Return ""
            start += separator.Length
            Dim finish = source.IndexOf(terminator, start, comparison)
            Dim result = If(finish < 0, source.Substring(start), source.Substring(start, finish - start))
            Return If(trimResult, result.Trim, result)
        End Function

        ''' <summary>The local name of the group that holds every user.</summary>
        Public Function GetEveryoneSecurityGroupName() As String
            Return New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing).Translate(GetType(NTAccount)).Value
        End Function

        ''' <summary>The product name of the program, else its assembly name.</summary>
        Public Function GetApplicationTitle() As String
            Dim entry = If(Assembly.GetEntryAssembly, Assembly.GetCallingAssembly)
            Dim product = entry.GetCustomAttribute(Of AssemblyProductAttribute)
            Return If(String.IsNullOrEmpty(product?.Product), entry.GetName.Name, product.Product)
        End Function

        <Extension>
        Public Function HasItems(items As IEnumerable) As Boolean
            Return items IsNot Nothing AndAlso items.GetEnumerator.MoveNext
        End Function
    End Module
End Namespace

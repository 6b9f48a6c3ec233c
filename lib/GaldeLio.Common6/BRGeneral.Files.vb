Imports System.IO

Namespace GaldeLio.Common6
    Partial Public Module ___BRGeneral
        ''' <summary>Makes the folder (and its parents); False, reported unless silent, when it can't be made.</summary>
        Public Function CreateDirectory(path As String, silentMode As Boolean) As Boolean
            Try
                Directory.CreateDirectory(path)
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
                ReportError($"creating the folder '{path}'", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>The profile's local files folder (common application data, GaldeLio\Profiles\profile).</summary>
        Public Function GetLocalFilesDirectory(profileName As String) As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Profiles", profileName)
        End Function

        ''' <summary>
        ''' The text with key, separator and value added at its end (after terminator), or put in
        ''' place of the key's value when the text holds it; GetStringSection2 reads it back.
        ''' </summary>
        Public Function AddStringSection2(text As String, key As String, value As String, separator As String, caseSensitive As Boolean, terminator As String) As String
            Dim comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim section = key & separator & value
            Dim keyAt = If(text, "").IndexOf(key & separator, comparison)
            If keyAt < 0 Then Return If(String.IsNullOrEmpty(text), section, text & terminator & section)
            Dim finish = If(String.IsNullOrEmpty(terminator), -1, text.IndexOf(terminator, keyAt, comparison))
            Return text.Substring(0, keyAt) & section & If(finish < 0, "", text.Substring(finish))
        End Function
    End Module
End Namespace

Imports System.IO

Namespace GaldeLio.Common6
    ''' <summary>What CheckDirectoryIsValid found.</summary>
    Public Enum CheckDirectoryResultsEnum
        Valid
        IsEmpty
        InvalidPath
        ValidButMissing
    End Enum

    Partial Public Module ModGeneral
        ''' <summary>
        ''' Whether the path can hold a folder: it must be given, and start with a drive letter
        ''' ("D:\", when local paths are allowed) or a network share ("\\server\", when network paths are).
        ''' </summary>
        Public Function CheckDirectoryIsValid(path As String, allowNetworkPath As Boolean, allowLocalPath As Boolean) As CheckDirectoryResultsEnum
            If String.IsNullOrWhiteSpace(path) Then Return CheckDirectoryResultsEnum.IsEmpty
            path = path.Trim()
            Dim isNetwork = path.StartsWith("\\") AndAlso path.Length > 2
            Dim isLocal = path.Length >= 3 AndAlso Char.IsLetter(path(0)) AndAlso path.Substring(1, 2) = ":\"
            If Not ((isNetwork AndAlso allowNetworkPath) OrElse (isLocal AndAlso allowLocalPath)) Then Return CheckDirectoryResultsEnum.InvalidPath
            Return If(Directory.Exists(path), CheckDirectoryResultsEnum.Valid, CheckDirectoryResultsEnum.ValidButMissing)
        End Function

        ''' <summary>A new file name with the extension in the temporary folder.</summary>
        Public Function GetTempFilename(extension As String) As String
            Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & "." & extension.TrimStart("."c))
        End Function

        ''' <summary>A new file name with the extension in the folder (the temporary folder when the folder is empty).</summary>
        Public Function GetTempFilename(folder As String, extension As String) As String
            If String.IsNullOrEmpty(folder) Then Return GetTempFilename(extension)
            Return IO.Path.Combine(folder, Guid.NewGuid().ToString("N") & "." & extension.TrimStart("."c))
        End Function

        ''' <summary>The file's length in bytes; -1 when there is no such file.</summary>
        Public Function GetFileLength(fileName As String) As Long
            Return If(IO.File.Exists(fileName), New IO.FileInfo(fileName).Length, -1)
        End Function
    End Module
End Namespace

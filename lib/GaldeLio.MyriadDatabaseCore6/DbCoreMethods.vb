Imports System.IO

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>File helpers of the database library.</summary>
    Public NotInheritable Class DbCoreMethods
        Private Sub New()
        End Sub

        ''' <summary>Takes a Myriad 5 file (layout or preferences) over as the Myriad 6 file when there is no Myriad 6 file yet; they share their XML.</summary>
        Public Shared Function ConvertV5FileToV6(v5Filename As String, v6Filename As String) As Boolean
            If Not File.Exists(v5Filename) OrElse File.Exists(v6Filename) Then Return False
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(v6Filename))
                File.Copy(v5Filename, v6Filename)
                Return True
            Catch ex As IOException
                ReportError("taking over a Myriad 5 file", ex, True)
                Return False
            End Try
        End Function
    End Class
End Namespace

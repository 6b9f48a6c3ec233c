Imports System.IO
Imports System.Windows

Namespace GaldeLio.Common6
    ''' <summary>File system steps the programs take at their start.</summary>
    Public NotInheritable Class SharedMethods
        Private Sub New()
        End Sub

        ''' <summary>Makes the folder (and its parents); False, reported unless silent, when it can't.</summary>
        Public Shared Function CreateDirectory(path As String, silentMode As Boolean) As Boolean
            Try
                Directory.CreateDirectory(path)
                Return True
            Catch ex As Exception
                ReportError($"Creating the folder {path}", ex, silentMode)
                Return False
            End Try
        End Function
    End Class
End Namespace

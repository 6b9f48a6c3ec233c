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

    Partial Public Module ModGeneral
        ''' <summary>
        ''' True when the system drive has at least the bytes free; otherwise the user is told,
        ''' unless silent.
        ''' </summary>
        Public Function CheckAvailableSystemDiskSpace(bytes As Long, silentMode As Boolean) As Boolean
            Dim systemDrive As New DriveInfo(Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)))
            If systemDrive.AvailableFreeSpace >= bytes Then Return True
            If Not silentMode Then MessageBox.Show($"Drive {systemDrive.Name} has only {ByteFormatter.FormatBytes(systemDrive.AvailableFreeSpace)} free; {ByteFormatter.FormatBytes(bytes)} is needed to run safely.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End Function
    End Module
End Namespace

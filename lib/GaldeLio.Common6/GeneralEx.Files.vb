Imports System.IO
Imports System.Windows

Namespace GaldeLio.Common6
    Partial Public Module GeneralEx
        ''' <summary>Marks the file as temporary (e.g. a media file being recorded or edited), so a sync leaves it alone.</summary>
        Public Sub SetTemporaryFileAttribute(fileName As String)
            If File.Exists(fileName) Then File.SetAttributes(fileName, File.GetAttributes(fileName) Or FileAttributes.Temporary)
        End Sub

        Public Sub ClearTemporaryFileAttribute(fileName As String)
            If File.Exists(fileName) Then File.SetAttributes(fileName, File.GetAttributes(fileName) And Not FileAttributes.Temporary)
        End Sub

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

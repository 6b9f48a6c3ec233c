Imports System.Windows

Namespace GaldeLio.Common6.UI
    ''' <summary>Asks for a folder (through the open-file dialog, picking the folder itself).</summary>
    Public NotInheritable Class BrowseForFolder
        Private Sub New()
        End Sub

        ''' <summary>The chosen folder, or "" when cancelled.</summary>
        Public Shared Function ShowDialog(owner As Window, title As String, initialFolder As String) As String
            Dim dialog As New Microsoft.Win32.OpenFileDialog With {.Title = title, .CheckFileExists = False, .ValidateNames = False, .FileName = "Select Folder"}
            If Not String.IsNullOrEmpty(initialFolder) AndAlso IO.Directory.Exists(initialFolder) Then dialog.InitialDirectory = initialFolder
            If dialog.ShowDialog(owner) <> True Then Return ""
            Return IO.Path.GetDirectoryName(dialog.FileName)
        End Function
    End Class
End Namespace

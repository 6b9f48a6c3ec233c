Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadMediaEngineCore6
Imports Microsoft.Win32

Namespace GaldeLio.MyriadDatabaseCore6.UI.MediaImportWizard
    ''' <summary>The media import wizard: files chosen by the user (or handed in) are brought into the database (or, updating, update its items) one by one, each with its outcome shown.</summary>
    Public Class MediaImportWizardWindow
        Inherits Window

        Private ReadOnly _FileList As New ListBox

        Public ReadOnly Property Importer As MediaImporter
        Public ReadOnly Property MediaEngine As MediaEngine
        Public ReadOnly Property Files As New List(Of String)

        Sub New(importer As MediaImporter, files As IEnumerable(Of String), mediaEngine As MediaEngine, updateExistingItems As Boolean)
            Me.Importer = importer
            Me.MediaEngine = mediaEngine
            If files IsNot Nothing Then Me.Files.AddRange(files)
            Title = If(updateExistingItems, "Update Media Info", "Import Media")
            Dim addButton As New Button With {.Content = "Add Files..."}
            AddHandler addButton.Click, Sub() AddFiles()
            Dim importButton As New Button With {.Content = If(updateExistingItems, "Update", "Import"), .IsDefault = True}
            AddHandler importButton.Click, Async Sub() Await ImportAsync()
            Dim panel As New DockPanel
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal}
            buttons.Children.Add(addButton)
            buttons.Children.Add(importButton)
            DockPanel.SetDock(buttons, Dock.Bottom)
            panel.Children.Add(buttons)
            panel.Children.Add(_FileList)
            Content = panel
            ShowFiles(Me.Files)
        End Sub

        Private Sub AddFiles()
            Dim dialog As New OpenFileDialog With {.Multiselect = True}
            If dialog.ShowDialog(Me) <> True Then Return
            Files.AddRange(dialog.FileNames)
            ShowFiles(Files)
        End Sub

        Private Sub ShowFiles(lines As IEnumerable(Of String))
            _FileList.ItemsSource = lines.ToList
        End Sub

        ''' <summary>Imports the files in turn; True when every one came in.</summary>
        Public Async Function ImportAsync() As Task(Of Boolean)
            Dim lines As New List(Of String)
            Dim allDone = True
            For Each file In Files
                Dim result = Await Importer.ImportFileAsync(file)
                allDone = allDone AndAlso result.Success
                lines.Add(If(result.Success, $"{result.MediaItem?.MediaId}  {file}", $"{file}: {result.FailureReason}"))
            Next
            ShowFiles(lines)
            Return allDone
        End Function
    End Class

    ''' <summary>The media information update wizard: the import wizard in update mode (the importer updates the items the files' names give).</summary>
    Public Class UpdateMediaInfoWizardWindow
        Inherits MediaImportWizardWindow

        Sub New(importer As MediaImporter, mediaEngine As MediaEngine, updateExistingItems As Boolean)
            MyBase.New(importer, Nothing, mediaEngine, updateExistingItems)
        End Sub
    End Class
End Namespace

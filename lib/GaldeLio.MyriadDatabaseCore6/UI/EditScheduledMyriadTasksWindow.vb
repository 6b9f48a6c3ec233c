Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Directory6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A task the database's Myriad programs run each day at a time: a command, while it is enabled.</summary>
    Public Class ScheduledMyriadTask
        ''' <summary>
        ''' Name and Command default to empty strings so that a row added in the grid never
        ''' serialises them as null.
        ''' </summary>
        Public Property Name As String = ""
        ''' <summary>
        ''' A new row's TimeSpan is zero, which is midnight.
        ''' </summary>
        Public Property TimeOfDay As TimeSpan
        Public Property Command As String = ""
        Public Property Enabled As Boolean = True
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>
    ''' The window the database's scheduled tasks are edited in (rows added, changed and deleted);
    ''' OK writes them to the database's settings (Tasks.Scheduled) and closes.
    ''' </summary>
    Public Class EditScheduledMyriadTasksWindow
        Inherits Window

        ''' <summary>
        ''' This key is read and written with index 0 in both the constructor and OK.
        ''' </summary>
        Public Const TASKS_SETTING As String = "Tasks.Scheduled"

        Public ReadOnly Property Database As MyriadDatabase
        Private ReadOnly _Tasks As New ObservableCollection(Of ScheduledMyriadTask)
        ''' <summary>
        ''' VB runs field initialisers in declaration order, so _Tasks already exists when the grid
        ''' binds to it; being observable, rows the grid adds or deletes change _Tasks directly.
        ''' </summary>
        Private ReadOnly _Grid As New DataGrid With {.ItemsSource = _Tasks, .CanUserAddRows = True, .CanUserDeleteRows = True}

        Public Sub New(database As MyriadDatabase, user As MyriadUser, directoryDatabase As DirectoryDatabase)
            Me.Database = database
            Title = "Scheduled Tasks"
            Width = 700
            Height = 500
            Dim stored = CStr(database.DatabaseSettings.Setting(TASKS_SETTING, 0))
            ' The string comparison is false for both an empty string and Nothing, so nothing is
            ' deserialised when no tasks were stored.
            If stored > "" Then JsonConvert.DeserializeObject(Of List(Of ScheduledMyriadTask))(stored).ForEach(AddressOf _Tasks.Add)
            Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(8), .MinWidth = 75}
            AddHandler okButton.Click, AddressOf OkButton_Click
            Dim cancelButton As New Button With {.Content = "Cancel", .IsCancel = True, .Margin = New Thickness(8), .MinWidth = 75}
            ' Cancel only closes, so the grid's edits never reach the settings, which are written
            ' only in OkButton_Click.
            AddHandler cancelButton.Click, Sub() Close()
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(okButton)
            buttons.Children.Add(cancelButton)
            Dim panel As New DockPanel
            ' DockPanel fills the remaining space with its last child, so the buttons must be
            ' added before the grid for the grid to take what is left above them.
            DockPanel.SetDock(buttons, Dock.Bottom)
            panel.Children.Add(buttons)
            panel.Children.Add(_Grid)
            Content = panel
        End Sub

        Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
            ' Commits the row still being edited, so its last cell value is in _Tasks before
            ' serialising; without this the final edit would be lost.
            _Grid.CommitEdit(DataGridEditingUnit.Row, True)
            Database.DatabaseSettings.Setting(TASKS_SETTING, 0) = JsonConvert.SerializeObject(_Tasks)
            ' When the write fails the window stays open, although the in-memory setting already
            ' holds the new JSON.
            If (Await DbCoreShared.WriteDatabaseSettingsAsync(Database, Database.DatabaseSettings)).IsSuccess Then Close()
        End Sub
    End Class
End Namespace

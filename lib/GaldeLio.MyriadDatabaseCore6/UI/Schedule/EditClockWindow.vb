Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Directory6

Namespace GaldeLio.MyriadDatabaseCore6.UI.Schedule
    ''' <summary>The window a schedule clock is edited in: its name and contents, written back to the database when StoreClockInDatabase.</summary>
    Public Class EditClockWindow
        Inherits Window

        ''' <summary>Which of the clock's settings may be changed.</summary>
        <Flags>
        Public Enum EnableClockSettingsFlags
            ''' <summary>
            ''' These are flags, so they combine: Name Or Contents (3) enables both fields, while
            ''' None leaves both read-only.
            ''' </summary>
            None = 0
            Name = 1
            Contents = 2
        End Enum

        ''' <summary>
        ''' When False, Save only changes the Clock object in memory; it must be set before Save is
        ''' clicked.
        ''' </summary>
        Public Property StoreClockInDatabase As Boolean
        ''' <summary>
        ''' The same clock object the caller passed in; Save changes it directly, whether or not it
        ''' is stored.
        ''' </summary>
        Public ReadOnly Property Clock As MyriadDatabaseCore6.Schedule.Clock

        ''' <summary>
        ''' Builds an empty window with no clock and no controls.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(database As MyriadDatabase, station As StationInfo, clock As MyriadDatabaseCore6.Schedule.Clock, flags As EnableClockSettingsFlags, allowSave As Boolean,
                       directoryDatabase As DirectoryDatabase, user As MyriadUser, appCallback As IAppCallback)
            Me.Clock = clock
            ' When station is Nothing, the title starts with " - " followed by the clock name.
            Title = $"{station?.StationName} - {clock.Name}"
            Width = 600
            Height = 500
            Dim name As New TextBox With {.Text = clock.Name, .IsEnabled = flags.HasFlag(EnableClockSettingsFlags.Name)}
            Dim contents As New TextBox With {.Text = clock.ClockData, .AcceptsReturn = True, .IsEnabled = flags.HasFlag(EnableClockSettingsFlags.Contents)}
            Dim save As New Button With {.Content = "Save", .IsEnabled = allowSave}
            Dim panel As New DockPanel
            DockPanel.SetDock(name, Dock.Top)
            DockPanel.SetDock(save, Dock.Bottom)
            ' The DockPanel fills its remaining space with the child added last, so contents,
            ' added after name (top) and save (bottom), takes the space between them.
            panel.Children.Add(name)
            panel.Children.Add(save)
            panel.Children.Add(contents)
            Content = panel
            ' Both texts are always written back, even from disabled fields, which still hold the
            ' original values. The clock is stored only when StoreClockInDatabase is True, and the
            ' window closes only after that write finishes.
            AddHandler save.Click, Async Sub()
                                       clock.Name = name.Text
                                       clock.ClockData = contents.Text
                                       If StoreClockInDatabase Then Await database.ScheduleStorage.WriteClockAsync(clock, False)
                                       Close()
                                   End Sub
        End Sub
    End Class
End Namespace

Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.MyriadDatabaseCore6.UI.Scheduling
    ''' <summary>The hours of a station's log between two hours, as scheduled: each hour and whether its adverts are merged.</summary>
    Public Class ScheduleLogControl
        Inherits UserControl

        Private ReadOnly _Grid As New DataGrid With {.IsReadOnly = True}

        Public Property Database As MyriadDatabase
        Public Property StationId As Integer
        Public Property Mode As Integer
        Public Property StartHourUtc As Date
        Public Property EndHourUtc As Date

        Public Sub New()
            Content = _Grid
        End Sub

        ''' <summary>Reads the log's hours from the start hour to the end hour.</summary>
        Public Async Function RefreshAsync() As Task
            Dim log = Database?.GetSharedPlayoutLog(StationId, True)
            If log Is Nothing Then Return
            _Grid.ItemsSource = Await log.ReadHourStartItemsAsync(StartHourUtc, If(EndHourUtc > StartHourUtc, EndHourUtc, StartHourUtc.AddDays(1)), System.Threading.CancellationToken.None, True)
        End Function
    End Class

    ''' <summary>The schedule log of a station in a window of its own.</summary>
    Public Class ScheduleLogWindow
        Inherits Window

        Public ReadOnly Property ScheduleLogControl As New ScheduleLogControl

        Public Sub New(database As MyriadDatabase, stationId As Integer, mode As Integer, displayShowScheduledLogOption As Boolean, startHourUtc As Date, endHourUtc As Date, appCallback As IAppCallback)
            Title = $"Schedule - {database?.GetStationInfo(stationId)?.StationName}"
            Width = 700
            Height = 600
            With ScheduleLogControl
                .Database = database
                .StationId = stationId
                .Mode = mode
                .StartHourUtc = If(startHourUtc = Date.MinValue, Date.UtcNow, startHourUtc)
                .EndHourUtc = endHourUtc
            End With
            Content = ScheduleLogControl
            AddHandler Loaded, Async Sub() Await ScheduleLogControl.RefreshAsync()
        End Sub

        Public Sub SetMode(mode As Integer)
            ScheduleLogControl.Mode = mode
        End Sub
    End Class
End Namespace

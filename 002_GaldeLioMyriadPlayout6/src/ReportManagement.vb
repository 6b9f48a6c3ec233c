Imports System.Data
Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI.Reports
Imports GaldeLio.MyriadMediaEngineCore6

''' <summary>
''' The program's reports, each read from the database and shown in a report window, and opening
''' what a report's row names.
''' </summary>
Public Class ReportManagement
    ''' <summary>A report's row was opened: a media item (or its id) shows its information window.</summary>
    Public Shared Async Function OpenReportItemHandlerAsync(sender As Object, reportItem As Object) As Task
        ' A report row may hand over the MediaItem itself. Otherwise only a boxed Integer is taken
        ' as a media id. Any other value, such as DBNull, a Long or a DataRowView, leaves item
        ' Nothing and ends the method two lines down.
        Dim item = TryCast(reportItem, MediaItem)
        ' The ?. leaves item Nothing when no database is open, so the method returns on the next
        ' line instead of throwing.
        If item Is Nothing AndAlso TypeOf reportItem Is Integer Then item = My.Application.MyriadDatabase?.Media.ReadItem(CInt(reportItem), True)
        If item Is Nothing Then Return
        ' Window.GetWindow gives the window holding the sender, or Nothing when the sender is no
        ' DependencyObject. Math.Max passes a negative station id, such as -1, on as 0.
        Await DesktopAppShared.ShowMediaItemInformationAsync(Window.GetWindow(TryCast(sender, DependencyObject)), Math.Max(My.Application.GetFirstActiveStationId, 0), item)
    End Function

    ''' <summary>
    ''' Every SQL report below comes through here. Because this is an Async Sub, a caller gets
    ''' control back once the query starts, before any window appears, and cannot await it. The
    ''' parameters travel with the SQL to ReportWindow.QueryAsync.
    ''' </summary>
    Private Shared Async Sub ShowReport(owner As FrameworkElement, title As String, sql As String, ParamArray parameters() As SqlParameter)
        Dim database = My.Application.MyriadDatabase
        ' With no open database, nothing is queried and no window opens.
        If database Is Nothing Then Return
        Dim rows = Await ReportWindow.QueryAsync(database, sql, parameters)
        ' When QueryAsync gives Nothing, no window opens.
        If rows Is Nothing Then Return
        ' The open handler passes on the row's MediaId value when the row is a DataRowView whose
        ' table has that column, and otherwise the row itself. Example: a Most Played row with
        ' MediaId 42 reaches OpenReportItemHandlerAsync as 42, which ReadItem then loads. For a
        ' row that is no DataRowView, the TryCast chain gives a Nothing Boolean?, which If treats
        ' as False. The window is owned by the window holding owner, or unowned when owner is
        ' Nothing.
        Dim window As New ReportWindow(title, rows, Function(sender, row) OpenReportItemHandlerAsync(sender, If(TryCast(row, DataRowView)?.Row.Table.Columns.Contains("MediaId"), DirectCast(row, DataRowView)("MediaId"), row))) With {.Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}
        window.Show()
    End Sub

    Public Shared Sub RunMostPlayedReport(owner As FrameworkElement, stationId As Integer, itemType As MyriadItemTypes?)
        ' Takes the 100 media ids with the most PlayLog rows for one station. MAX(Title) picks a
        ' single title when plays of one id were logged under several titles.
        ShowReport(owner, "Most Played", "SELECT TOP 100 p.MediaId, MAX(p.Title) AS Title, COUNT(*) AS Plays FROM PlayLog p WHERE p.StationId = @StationId GROUP BY p.MediaId ORDER BY Plays DESC",
                   New SqlParameter("@StationId", stationId))
    End Sub

    Public Shared Sub RunGraphicalMediaStatisticsReport(owner As FrameworkElement, station As StationInfoViewModel)
        ' Counts items and total minutes per item type over the whole Media table. Minutes is the
        ' summed DurationMs divided by 60000, so 180000 ms gives 3.
        ShowReport(owner, "Media Statistics", "SELECT ItemType, COUNT(*) AS Items, SUM(DurationMs) / 60000 AS Minutes FROM Media GROUP BY ItemType ORDER BY ItemType")
    End Sub

    Public Shared Sub RunDuplicateMediaReport(owner As FrameworkElement)
        ' Lists every copy of each title that occurs more than once, sorted by title so the copies
        ' sit together.
        ShowReport(owner, "Duplicate Media", "SELECT m.MediaId, m.Title, m.DurationMs FROM Media m WHERE m.Title IN (SELECT Title FROM Media GROUP BY Title HAVING COUNT(*) > 1) ORDER BY m.Title, m.MediaId")
    End Sub

    Public Shared Async Sub RunUserSummaryReport(owner As FrameworkElement)
        Dim directory = My.Application.DirectoryDatabase
        If directory Is Nothing Then Return
        ' Reads from the directory database rather than the media database. The window is
        ' therefore built here without ShowReport and gets no handler for opening a row.
        Dim contacts = Await directory.ReadContactsWithLoginNameAsync(False)
        If contacts Is Nothing Then Return
        Dim window As New ReportWindow("Users", contacts) With {.Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}
        window.Show()
    End Sub

    Public Shared Sub RunScheduleSummaryReport(owner As FrameworkElement, log As ILog)
        ' Covers hours from the current one on, grouped by SequenceBase; @Now is the current UTC
        ' time as a sequence base. Items counts rows with SequenceIndex above 0, and Adverts
        ' counts rows whose MediaItemType is Commercial. AdvertsMerged is cast to INT because SQL
        ' Server's MAX does not take a bit column; MAX is 1 when any row of the hour is merged.
        ShowReport(owner, "Schedule Summary", "SELECT SequenceBase AS Hour, SUM(CASE WHEN SequenceIndex > 0 THEN 1 ELSE 0 END) AS Items, SUM(CASE WHEN MediaItemType = @Commercial THEN 1 ELSE 0 END) AS Adverts, MAX(CAST(AdvertsMerged AS INT)) AS AdvertsMerged " &
                   "FROM LogItems WHERE StationId = @StationId AND IsDeleted = 0 AND SequenceBase >= @Now GROUP BY SequenceBase ORDER BY SequenceBase",
                   New SqlParameter("@StationId", log.StationId), New SqlParameter("@Commercial", CInt(MediaItemTypes.Commercial)), New SqlParameter("@Now", LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow)))
    End Sub

    ''' <summary>The coming hours with no items, or whose adverts are not merged where the station has adverts.</summary>
    Public Shared Sub RunScheduleWarningsReport(owner As FrameworkElement, log As ILog)
        ' Keeps an hour when it has no rows with SequenceIndex above 0. When the station enables
        ' advert scheduling or import (@Adverts = 1), it also keeps an hour where no row has
        ' AdvertsMerged set. Example: an hour of 12 items, none merged, is listed only when
        ' @Adverts is 1.
        ShowReport(owner, "Schedule Warnings", "SELECT SequenceBase AS Hour, SUM(CASE WHEN SequenceIndex > 0 THEN 1 ELSE 0 END) AS Items, MAX(CAST(AdvertsMerged AS INT)) AS AdvertsMerged FROM LogItems " &
                   "WHERE StationId = @StationId AND IsDeleted = 0 AND SequenceBase >= @Now GROUP BY SequenceBase HAVING SUM(CASE WHEN SequenceIndex > 0 THEN 1 ELSE 0 END) = 0 OR (@Adverts = 1 AND MAX(CAST(AdvertsMerged AS INT)) = 0) ORDER BY SequenceBase",
                   New SqlParameter("@StationId", log.StationId), New SqlParameter("@Now", LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow)), New SqlParameter("@Adverts", If(log.StationSettings.IsAdvertScheduleOrImportEnabled, 1, 0)))
    End Sub

    ''' <summary>The items of the hour (the current hour when none is given).</summary>
    Public Shared Sub ExecuteRunScheduledHourInfoReport(owner As FrameworkElement, log As ILog, hourUtc As Date?, reportItem As Object)
        If log Is Nothing Then Return
        ' With no hour given, the current UTC time is used. The time is converted to a sequence
        ' base and matched exactly against SequenceBase.
        ShowReport(owner, "Scheduled Hour", "SELECT SequenceIndex, MediaId, ChainType, ItemData FROM LogItems WHERE StationId = @StationId AND SequenceBase = @Hour AND SequenceIndex > 0 AND IsDeleted = 0 ORDER BY SequenceIndex",
                   New SqlParameter("@StationId", log.StationId), New SqlParameter("@Hour", LogItemSequence.GetSequenceBaseFromUtcDateTime(If(hourUtc, Date.UtcNow))))
    End Sub

    Public Shared Sub RunAiVoiceLinkCreationReport(owner As FrameworkElement, stationId As Integer)
        ' The LIKE pattern finds ItemData holding the text "ItemType": followed by AiVoiceLink's
        ' number and a comma. The comma stops a number such as 1 from also matching 12. Both past
        ' and coming hours are listed.
        ShowReport(owner, "AI Voice Links", "SELECT SequenceBase AS Hour, SequenceIndex, MediaId, ItemData FROM LogItems WHERE StationId = @StationId AND IsDeleted = 0 AND ItemData LIKE @Type ORDER BY SequenceBase, SequenceIndex",
                   New SqlParameter("@StationId", stationId), New SqlParameter("@Type", $"%""ItemType"":{CInt(MyriadItemTypes.AiVoiceLink)},%"))
    End Sub

    ''' <summary>The media items' coming moves to another category (table MediaMoves).</summary>
    Public Shared Sub RunMediaFutureMovesReport(owner As FrameworkElement)
        ' The LEFT JOIN keeps moves whose media id has no Media row, with Title then Nothing. @Now
        ' is a UTC DateTime compared with MoveDateUtc, so only moves from now on appear.
        ShowReport(owner, "Media Future Moves", "SELECT mv.MoveDateUtc, mv.MediaId, m.Title, mv.StationId, mv.AttributeType, mv.AttributeNumber FROM MediaMoves mv LEFT JOIN Media m ON m.MediaId = mv.MediaId WHERE mv.MoveDateUtc >= @Now ORDER BY mv.MoveDateUtc, mv.MediaId",
                   New SqlParameter("@Now", Date.UtcNow))
    End Sub

    ''' <summary>The station's listener requests, with the first coming hour of its log that holds the item asked for.</summary>
    Public Shared Sub RunScheduledLogListenerRequestsReport(owner As FrameworkElement, log As ILog)
        ' Lists every request of the station, newest first. The subquery gives the lowest
        ' SequenceBase, from the current hour on, where the station's undeleted log holds the
        ' requested MediaId, or NULL when none does.
        ShowReport(owner, "Listener Requests", "SELECT r.RequestedUtc, r.ListenerName, r.MediaId, m.Title, r.Message, (SELECT MIN(l.SequenceBase) FROM LogItems l WHERE l.StationId = r.StationId AND l.MediaId = r.MediaId AND l.IsDeleted = 0 AND l.SequenceBase >= @Now) AS ScheduledHour " &
                   "FROM ListenerRequests r LEFT JOIN Media m ON m.MediaId = r.MediaId WHERE r.StationId = @StationId ORDER BY r.RequestedUtc DESC",
                   New SqlParameter("@StationId", log.StationId), New SqlParameter("@Now", LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow)))
    End Sub

    ''' <summary>Which clock the station plays in each hour of the week, as the clock assignment window keeps it.</summary>
    Public Shared Function RunClockAssignmentReportAsync(owner As FrameworkElement, stationId As Integer) As Task
        ' ShowReport is an Async Sub, so the task returned below is already complete while the
        ' query still runs. Awaiting it does not wait for the window.
        ShowReport(owner, "Clock Assignments", "SELECT a.DayOfWeek, a.Hour, a.ClockId, c.Name FROM ClockAssignments a LEFT JOIN Clocks c ON c.ClockId = a.ClockId WHERE a.StationId = @StationId ORDER BY a.DayOfWeek, a.Hour",
                   New SqlParameter("@StationId", stationId))
        Return Task.CompletedTask
    End Function

    ''' <summary>The scheduling rules the station's items of this type (titles or serial links) failed most often.</summary>
    Public Shared Sub RunTopRuleFailsReport(owner As FrameworkElement, itemType As MyriadItemTypes, log As ILog)
        ' The item type is sent as an INT parameter. The result is the 100 rules with the most
        ' fails, each with the latest SequenceBase it failed in.
        ShowReport(owner, "Top Rule Fails", "SELECT TOP 100 RuleName, COUNT(*) AS Fails, MAX(SequenceBase) AS LastHour FROM ScheduleRuleFails WHERE StationId = @StationId AND ItemType = @ItemType GROUP BY RuleName ORDER BY Fails DESC",
                   New SqlParameter("@StationId", log.StationId), New SqlParameter("@ItemType", CInt(itemType)))
    End Sub

    ''' <summary>The last day's log items that did not play, and the items played that the log did not hold.</summary>
    Public Shared Sub RunScheduleDiscrepanciesReport(owner As FrameworkElement, log As ILog)
        ' Two halves share one ORDER BY. The first gives log items with media from the last 24
        ' hours, up to but not including the current hour, that no PlayLog row references. The
        ' second gives plays since a day ago with LogReference 0, whose Hour is StartUtc formatted
        ' as yyyyMMddHH and cast to INT. Column names come from the first half. @From and @FromUtc
        ' are one day back, as a sequence base and as a DateTime.
        ShowReport(owner, "Schedule Discrepancies", "SELECT 'Not played' AS Discrepancy, l.SequenceBase AS Hour, l.MediaId, m.Title FROM LogItems l LEFT JOIN Media m ON m.MediaId = l.MediaId " &
                   "WHERE l.StationId = @StationId AND l.IsDeleted = 0 AND l.SequenceIndex > 0 AND l.MediaId > 0 AND l.SequenceBase >= @From AND l.SequenceBase < @Now AND NOT EXISTS (SELECT 1 FROM PlayLog p WHERE p.LogReference = l.Reference) " &
                   "UNION ALL SELECT 'Not scheduled', CAST(FORMAT(p.StartUtc, 'yyyyMMddHH') AS INT), p.MediaId, p.Title FROM PlayLog p WHERE p.StationId = @StationId AND p.LogReference = 0 AND p.StartUtc >= @FromUtc ORDER BY Hour, MediaId",
                   New SqlParameter("@StationId", log.StationId), New SqlParameter("@Now", LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow)),
                   New SqlParameter("@From", LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow.AddDays(-1))), New SqlParameter("@FromUtc", Date.UtcNow.AddDays(-1)))
    End Sub
End Class

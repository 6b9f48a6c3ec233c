Imports System.Data.SqlClient
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' Fills a station's missing log hours. A station that is part of another (a split) takes the
    ''' hours from its parent's log; any other station schedules an hour from the clock assigned to
    ''' it (table ClockAssignments). Log imports need data this database does not keep, so the hours
    ''' left stay missing and the result says so. The station's advert logs, where it imports them,
    ''' are then merged into the hours.
    ''' </summary>
    Public Class AutoSchedule
        ''' <summary>Which hours to fill (UTC, inclusive), why, and the ways that may be tried.</summary>
        Public Class AutoScheduleParams
            Public ReadOnly Property Owner As Object
            Public ReadOnly Property StartHourUtc As Date
            Public ReadOnly Property EndHourUtc As Date
            Public ReadOnly Property Reason As ScheduleReasonEnum
            ''' <summary>The state of the engine playing the log (a MyriadPlayoutCore6.QaeState), if any.</summary>
            Public ReadOnly Property QaeState As Object
            Public Property Progress As ProgressClass
            Public Property SilentMode As Boolean
            Public Property CurrentUser As MyriadUser
            Public Property TryCopyFromParent As Boolean = True
            Public Property TryLogImport As Boolean = True
            Public Property TryMyriadSchedule As Boolean = True
            Public Property ScheduleMainLog As Boolean = True

            Public Sub New(owner As Object, startHourUtc As Date, endHourUtc As Date, reason As ScheduleReasonEnum, qaeState As Object, preset As Object)
                Me.Owner = owner
                Me.StartHourUtc = startHourUtc
                Me.EndHourUtc = endHourUtc
                Me.Reason = reason
                Me.QaeState = qaeState
            End Sub
        End Class

        ''' <summary>Whether every hour asked for is in the log, and what was done.</summary>
        Public Class AutoScheduleResult
            Public Property SchedulingResult As Boolean
            Public ReadOnly Property Messages As New List(Of String)
        End Class

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _StationId As Integer

        Public Sub New(database As MyriadDatabase, stationId As Integer, owner As Object)
            _Database = database
            _StationId = stationId
        End Sub

        ''' <summary>The default preset keeps every way on; nothing is stored to undo.</summary>
        Public Function SetParamsFromDefaultSchedulePresetAsync(params As AutoScheduleParams, silentMode As Boolean) As Task
            params.TryCopyFromParent = True
            params.TryLogImport = True
            params.TryMyriadSchedule = True
            params.ScheduleMainLog = True
            Return Task.CompletedTask
        End Function

        Public Function AutoScheduleAsync(params As AutoScheduleParams, cancellationToken As CancellationToken?) As Task(Of AutoScheduleResult)
            Return Task.Run(Function() AutoSchedule(params))
        End Function

        ''' <summary>Fills each missing hour of the range it can; the result is True when none is missing afterwards.</summary>
        Public Function AutoSchedule(params As AutoScheduleParams) As AutoScheduleResult
            Dim result As New AutoScheduleResult With {.SchedulingResult = True}
            Dim log = _Database.GetSharedPlayoutLog(_StationId, params.SilentMode)
            Dim parentId = _Database.GetStationInfo(_StationId)?.ParentStationId
            Dim parentLog = If(parentId.HasValue, _Database.GetSharedPlayoutLog(parentId.Value, True), Nothing)
            Dim categoryItems As New Dictionary(Of Integer, List(Of Integer))
            Dim hour = params.StartHourUtc
            While hour <= params.EndHourUtc
                If log.ReadHourStartItem(hour, True) Is Nothing Then
                    Dim items = If(params.ScheduleMainLog AndAlso params.TryCopyFromParent AndAlso parentLog?.ReadHourStartItem(hour, True) IsNot Nothing,
                                   parentLog.ReadItems(ILog.GetSequenceWithHourStartIndex(hour), ILog.GetSequenceWithLastIndex(hour), LogItemAdditionalInfoEnum.None, Nothing, True), Nothing)
                    Dim clockName As String = Nothing
                    If items IsNot Nothing AndAlso log.AddHour(hour, items, False, $"Copied from station {parentId}", True, params.SilentMode) Then
                        result.Messages.Add($"{hour:g}: copied from station {parentId}")
                    ElseIf Not parentId.HasValue AndAlso params.ScheduleMainLog AndAlso params.TryMyriadSchedule AndAlso ScheduleHourFromClock(log, hour, categoryItems, params.SilentMode, clockName) Then
                        result.Messages.Add($"{hour:g}: scheduled from clock {clockName}")
                    Else
                        result.SchedulingResult = False
                        result.Messages.Add($"{hour:g}: could not be scheduled")
                    End If
                End If
                hour = hour.AddHours(1)
            End While
            ' A station whose advert logs are imported gets them merged into the hours not merged yet.
            If log.StationSettings?.AdvertLogs.IsImportEnabled Then
                Dim merged = log.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(params.StartHourUtc, params.EndHourUtc, False, params.Owner, params.Reason), MyriadLog.ImportLogReportingEnum.None, params.Owner).GetAwaiter.GetResult()
                result.Messages.AddRange(merged.Messages)
                If Not merged.Success Then result.SchedulingResult = False
            End If
            Return result
        End Function

        ''' <summary>
        ''' Writes the hour from the clock assigned to its day of the week and hour (local time): each
        ''' line of the clock names a category (its number or description) and takes the media item
        ''' of that category that the station played least recently. False when no clock is
        ''' assigned or it gives no item.
        ''' </summary>
        Private Function ScheduleHourFromClock(log As MyriadLog, hourUtc As Date, categoryItems As Dictionary(Of Integer, List(Of Integer)), silentMode As Boolean, ByRef clockName As String) As Boolean
            Dim attributesId = _Database.GetStationAttributesId(_StationId)
            Dim clockData As String = Nothing
            Dim items As New List(Of LogItem)
            Dim startUtc = hourUtc
            Try
                Using connection = _Database.GetConnection()
                    Using command As New SqlCommand("SELECT c.Name, c.ClockData FROM ClockAssignments a JOIN Clocks c ON c.ClockId = a.ClockId WHERE a.StationId = @StationId AND a.DayOfWeek = @DayOfWeek AND a.Hour = @Hour", connection)
                        command.Parameters.AddWithValue("@StationId", _StationId)
                        command.Parameters.AddWithValue("@DayOfWeek", CInt(hourUtc.ToLocalTime.DayOfWeek))
                        command.Parameters.AddWithValue("@Hour", hourUtc.ToLocalTime.Hour)
                        Using reader = command.ExecuteReader()
                            If Not reader.Read() Then Return False
                            clockName = reader.GetString(0)
                            clockData = If(reader.IsDBNull(1), "", reader.GetString(1))
                        End Using
                    End Using
                    For Each line In clockData.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim)
                        Dim category As Integer
                        If Not Integer.TryParse(line, category) Then category = If(_Database.StationsAttributes(attributesId).FirstOrDefault(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category AndAlso String.Equals(a.Description, line, StringComparison.CurrentCultureIgnoreCase))?.AttributeNumber, 0)
                        If category = 0 Then Continue For
                        If Not categoryItems.ContainsKey(category) Then categoryItems(category) = ReadCategoryItemsLeastRecentFirst(connection, attributesId, category)
                        ' The item taken goes to the back, so the category's items take turns.
                        Dim candidates = categoryItems(category)
                        Dim media = If(candidates.Count = 0, Nothing, _Database.Media.ReadItem(candidates(0), True))
                        If media Is Nothing Then Continue For
                        candidates.Add(candidates(0))
                        candidates.RemoveAt(0)
                        Dim item = log.GetNewLogItemFromMediaItem(media)
                        item.EstimatedStartDateTimeUtc = startUtc
                        startUtc += media.Duration
                        items.Add(item)
                    Next
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError("scheduling a log hour from its clock", ex, silentMode)
                Return False
            End Try
            Return items.Count > 0 AndAlso log.AddHour(hourUtc, items, False, $"Scheduled from clock {clockName}", True, silentMode)
        End Function

        ''' <summary>The media items of the category, the one the station played (or has in its log) least recently first.</summary>
        Private Function ReadCategoryItemsLeastRecentFirst(connection As SqlConnection, attributesId As Integer, category As Integer) As List(Of Integer)
            Dim result As New List(Of Integer)
            Using command As New SqlCommand("SELECT m.MediaId FROM Media m WHERE EXISTS (SELECT 1 FROM MediaAttributes a WHERE a.MediaId = m.MediaId AND a.StationId = @AttributesId AND a.AttributeType = @AttributeType AND a.AttributeNumber = @Category) " &
                                            "ORDER BY (SELECT MAX(u.StartUtc) FROM (SELECT p.StartUtc FROM PlayLog p WHERE p.StationId = @StationId AND p.MediaId = m.MediaId " &
                                            "UNION ALL SELECT l.EstimatedStartUtc FROM LogItems l WHERE l.StationId = @StationId AND l.MediaId = m.MediaId AND l.IsDeleted = 0) u), m.MediaId", connection)
                command.Parameters.AddWithValue("@AttributesId", attributesId)
                command.Parameters.AddWithValue("@AttributeType", CInt(AttributeTypeInfo.AttributesTypeEnum.Category))
                command.Parameters.AddWithValue("@Category", category)
                command.Parameters.AddWithValue("@StationId", _StationId)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(reader.GetInt32(0))
                    End While
                End Using
            End Using
            Return result
        End Function
    End Class
End Namespace

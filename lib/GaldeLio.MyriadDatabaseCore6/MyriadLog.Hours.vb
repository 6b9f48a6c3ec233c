Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadLog
        ''' <summary>How a scheduling step on the log's hours went, with its messages.</summary>
        Public Class ScheduleResult
            Public Property Success As Boolean
            Public ReadOnly Property Messages As New List(Of String)

            Public Function GetResultsString() As String
                Return String.Join(Environment.NewLine, Messages)
            End Function
        End Class

        ''' <summary>Which hours a scheduling step works on (UTC), whether it may change hours already played, and why.</summary>
        Public Class RemoveAdvertsParams
            Public ReadOnly Property StartHourUtc As Date
            Public ReadOnly Property EndHourUtc As Date
            Public ReadOnly Property IncludePlayedHours As Boolean
            Public ReadOnly Property Owner As Object
            Public ReadOnly Property Reason As ScheduleReasonEnum

            Public Sub New(startHourUtc As Date, endHourUtc As Date, includePlayedHours As Boolean, owner As Object, reason As ScheduleReasonEnum)
                Me.StartHourUtc = startHourUtc
                Me.EndHourUtc = endHourUtc
                Me.IncludePlayedHours = includePlayedHours
                Me.Owner = owner
                Me.Reason = reason
            End Sub
        End Class

        Public Class MergeAdvertLogsParams
            Inherits RemoveAdvertsParams

            Public Sub New(startHourUtc As Date, endHourUtc As Date, includePlayedHours As Boolean, owner As Object, reason As ScheduleReasonEnum)
                MyBase.New(startHourUtc, endHourUtc, includePlayedHours, owner, reason)
            End Sub
        End Class

        ''' <summary>How much an advert log import reports.</summary>
        Public Enum ImportLogReportingEnum
            None
        End Enum

        ''' <summary>
        ''' Writes the items as the hour (made when missing; with overwrite its items are replaced),
        ''' in their order; notes are kept with the hour's start item.
        ''' </summary>
        Public Function AddHour(hourUtc As Date, items As IEnumerable(Of LogItem), overwrite As Boolean, notes As String, raiseEvents As Boolean, silentMode As Boolean) As Boolean
            Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
            If overwrite AndAlso Not Execute("DELETE FROM LogItems WHERE StationId = @StationId AND SequenceBase = @Base AND SequenceIndex > 0", Sub(c) c.Parameters.AddWithValue("@Base", sequenceBase), "clearing a log hour", silentMode) Then Return False
            EnsureHourStartItem(sequenceBase)
            Execute("UPDATE LogItems SET ItemData = @Notes WHERE StationId = @StationId AND SequenceBase = @Base AND SequenceIndex = 0",
                    Sub(c)
                        c.Parameters.AddWithValue("@Base", sequenceBase)
                        c.Parameters.AddWithValue("@Notes", Newtonsoft.Json.JsonConvert.SerializeObject(New LogItem With {.ItemTitle = notes}))
                    End Sub, "writing a log hour's notes", True)
            Dim index = 1
            For Each item In items
                item.ItemSequence = New LogItemSequence(sequenceBase, index)
                If Not WriteNewItem(item, silentMode) Then Return False
                index += 1
            Next
            If raiseEvents Then OnHoursChanged(New LogHoursChangedEventArgs(HoursChangeTypeEnum.HoursAdded, New List(Of Integer) From {sequenceBase}))
            Return True
        End Function

        ''' <summary>Removes the adverts (items playing commercials) of the hours, and marks the hours as having no adverts merged.</summary>
        Public Function RemoveAdvertsAsync(params As RemoveAdvertsParams, owner As Object, silentMode As Boolean) As Task(Of ScheduleResult)
            Return Task.Run(Function()
                                Dim result As New ScheduleResult
                                result.Success = Execute("DELETE FROM LogItems WHERE StationId = @StationId AND SequenceBase BETWEEN @Start AND @End AND SequenceIndex > 0 AND MediaItemType = @Commercial; " &
                                                         "UPDATE LogItems SET AdvertsMerged = 0 WHERE StationId = @StationId AND SequenceBase BETWEEN @Start AND @End AND SequenceIndex = 0",
                                                         Sub(c)
                                                             c.Parameters.AddWithValue("@Start", LogItemSequence.GetSequenceBaseFromUtcDateTime(params.StartHourUtc))
                                                             c.Parameters.AddWithValue("@End", LogItemSequence.GetSequenceBaseFromUtcDateTime(params.EndHourUtc))
                                                             c.Parameters.AddWithValue("@Commercial", CInt(MediaItemTypes.Commercial))
                                                         End Sub, "removing a log's adverts", silentMode)
                                Return result
                            End Function)
        End Function

        ''' <summary>
        ''' Merges the station's advert logs into the hours of the log. Its AdvertLogs settings name
        ''' one file a day: Prefix, the local date in FilenameFormat and Suffix, in FirstFilePath. Each
        ''' line of a file is an advert: the local time of its break and its Media ID (split by a
        ''' comma, tab or space). A break's adverts go before the first item of the hour due at or
        ''' after the break (else at the end of the hour), and the hour is marked as merged. Hours
        ''' merged already, and played hours unless IncludePlayedHours, are left; an hour not in the
        ''' log, a missing file and an unknown Media ID are reported.
        ''' </summary>
        Public Function MergeAdvertLogAsync(params As MergeAdvertLogsParams, reporting As ImportLogReportingEnum, owner As Object) As Task(Of ScheduleResult)
            Return Task.Run(Function()
                                Dim result As New ScheduleResult With {.Success = True}
                                Dim settings = StationSettings.AdvertLogs
                                Dim hour = params.StartHourUtc.Date.AddHours(params.StartHourUtc.Hour)
                                While hour <= params.EndHourUtc
                                    Dim localHour = hour.ToLocalTime
                                    Dim startItem = ReadHourStartItem(hour, True)
                                    Dim file = IO.Path.Combine(settings.FirstFilePath, settings.Prefix & localHour.ToString(settings.FilenameFormat, Globalization.CultureInfo.InvariantCulture) & settings.Suffix)
                                    If startItem Is Nothing Then
                                        result.Success = False
                                        result.Messages.Add($"{localHour:g}: the hour is not in the log")
                                    ElseIf startItem.AdvertsMerged OrElse (Not params.IncludePlayedHours AndAlso hour.AddHours(1) <= Date.UtcNow) Then
                                        ' Left as it is.
                                    ElseIf Not IO.File.Exists(file) Then
                                        result.Success = False
                                        result.Messages.Add($"{localHour:g}: the advert log {file} is missing")
                                    Else
                                        Dim adverts As New List(Of Tuple(Of Date, Integer))
                                        For Each line In IO.File.ReadAllLines(file)
                                            Dim parts = line.Split({","c, ControlChars.Tab, " "c}, StringSplitOptions.RemoveEmptyEntries)
                                            Dim time As TimeSpan, mediaId As Integer
                                            If parts.Length < 2 OrElse Not TimeSpan.TryParse(parts(0), Globalization.CultureInfo.InvariantCulture, time) OrElse Not Integer.TryParse(parts(1), mediaId) Then Continue For
                                            Dim breakUtc = localHour.Date.Add(time).ToUniversalTime
                                            If breakUtc >= hour AndAlso breakUtc < hour.AddHours(1) Then adverts.Add(Tuple.Create(breakUtc, mediaId))
                                        Next
                                        If Not MergeAdverts(hour, adverts, result) Then result.Success = False
                                    End If
                                    hour = hour.AddHours(1)
                                End While
                                Return result
                            End Function)
        End Function

        ''' <summary>
        ''' Puts the adverts (break time, Media ID) into the hour and marks it merged: each break goes
        ''' before the hour's first item due at or after it, the latest break first so that the places
        ''' found stay right.
        ''' </summary>
        Private Function MergeAdverts(hourUtc As Date, adverts As List(Of Tuple(Of Date, Integer)), result As ScheduleResult) As Boolean
            Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
            Dim items = ReadItems(New LogItemSequence(sequenceBase, 1), New LogItemSequence(sequenceBase, SequenceLastHourIndex), LogItemAdditionalInfoEnum.None, Nothing, True)
            If items Is Nothing Then Return False
            Dim merged = 0
            For Each advertBreak In adverts.GroupBy(Function(a) a.Item1).OrderByDescending(Function(b) b.Key)
                Dim before = items.FirstOrDefault(Function(i) i.EstimatedStartDateTimeUtc >= advertBreak.Key)
                Dim index = If(before IsNot Nothing, before.ItemSequence.SequenceIndex, If(items.Count = 0, 1, items(items.Count - 1).ItemSequence.SequenceIndex + 1))
                For Each advert In advertBreak.Reverse
                    Dim item = GetNewLogItemFromMediaId(advert.Item2)
                    If item Is Nothing Then
                        result.Messages.Add($"{advertBreak.Key.ToLocalTime:g}: there is no media item {advert.Item2}")
                        Continue For
                    End If
                    item.ItemType = MyriadItemTypes.Advert
                    item.ReferenceDateTimeUtc = advertBreak.Key
                    item.EstimatedStartDateTimeUtc = advertBreak.Key
                    item.ItemSequence = GetInsertSequenceBefore(New LogItemSequence(sequenceBase, index), False, True)
                    If item.ItemSequence.SequenceBase = 0 OrElse Not WriteNewItem(item, True) Then Return False
                    merged += 1
                Next
            Next
            result.Messages.Add($"{hourUtc.ToLocalTime:g}: {merged} adverts merged")
            Return Execute("UPDATE LogItems SET AdvertsMerged = 1 WHERE StationId = @StationId AND SequenceBase = @Base AND SequenceIndex = 0", Sub(c) c.Parameters.AddWithValue("@Base", sequenceBase), "marking a log hour's adverts merged", True)
        End Function
    End Class
End Namespace

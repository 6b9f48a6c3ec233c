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
        ''' Merges the station's advert logs into the hours. No advert log format is known to this
        ''' library, so nothing is merged and the result says so.
        ''' </summary>
        Public Function MergeAdvertLogAsync(params As MergeAdvertLogsParams, reporting As ImportLogReportingEnum, owner As Object) As Task(Of ScheduleResult)
            Dim result As New ScheduleResult
            result.Messages.Add("No advert log could be read for these hours.")
            Return Task.FromResult(result)
        End Function
    End Class
End Namespace

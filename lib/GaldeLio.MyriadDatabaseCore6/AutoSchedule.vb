Imports System.Threading

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' Fills a station's missing log hours. A station that is part of another (a split) takes the
    ''' hours from its parent's log; music scheduling from clocks and rules, and log imports, need
    ''' data this database does not keep, so the hours they would fill stay missing and the result
    ''' says so.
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
            Dim hour = params.StartHourUtc
            While hour <= params.EndHourUtc
                If log.ReadHourStartItem(hour, True) Is Nothing Then
                    Dim items = If(params.ScheduleMainLog AndAlso params.TryCopyFromParent AndAlso parentLog?.ReadHourStartItem(hour, True) IsNot Nothing,
                                   parentLog.ReadItems(ILog.GetSequenceWithHourStartIndex(hour), ILog.GetSequenceWithLastIndex(hour), LogItemAdditionalInfoEnum.None, Nothing, True), Nothing)
                    If items IsNot Nothing AndAlso log.AddHour(hour, items, False, $"Copied from station {parentId}", True, params.SilentMode) Then
                        result.Messages.Add($"{hour:g}: copied from station {parentId}")
                    Else
                        result.SchedulingResult = False
                        result.Messages.Add($"{hour:g}: could not be scheduled")
                    End If
                End If
                hour = hour.AddHours(1)
            End While
            Return result
        End Function
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>How far ahead a station's log is scheduled automatically: not at all, just in time, continuously, by a number of hours (the value), or by custom days.</summary>
    Public Enum AutoScheduleHoursAheadEnum
        Disabled = 0
        OneHour = 1
        TwoHours = 2
        OneDay = 24
        OneWeek = 168
        JustInTime = -1
        Custom = -2
        Continuous = -3
    End Enum

    Partial Public Class StationSettings
        Partial Public Class SchedulingSettings
            Public Property AutoScheduleHoursAhead As AutoScheduleHoursAheadEnum = AutoScheduleHoursAheadEnum.Disabled
            ''' <summary>The minutes past each hour the schedule-ahead check waits for.</summary>
            Public Property AutoScheduleHoursAheadMinsPastHour As Integer = 5
            Public Property AutoScheduleCustomDays As Integer = 1
        End Class

        ''' <summary>Whether adverts are scheduled or their logs imported, so hours need their adverts merged.</summary>
        Public ReadOnly Property IsAdvertScheduleOrImportEnabled As Boolean
            Get
                Return Scheduling.ScheduleAdverts OrElse AdvertLogs.IsImportEnabled
            End Get
        End Property

        ''' <summary>
        ''' Applies what the station's cloud settings require of these settings. Only called while
        ''' the cloud storage is connected, which the cloud stand-in never is, and no requirement is
        ''' known here, so the settings stay as they are.
        ''' </summary>
        Public Sub EnforceCloudSettingRequirements(silentMode As Boolean)
        End Sub

        ''' <summary>Sends a summary of the station's settings to the metrics.</summary>
        Public Sub SendStationSettingsMetrics(properties As Dictionary(Of String, String))
            Append($"Metrics StationSettings scheduleAhead={Scheduling.AutoScheduleHoursAhead} adverts={IsAdvertScheduleOrImportEnabled} billboard={NowPlaying.WriteBillboardFile}", DebugMode.Trace)
        End Sub
    End Class
End Namespace

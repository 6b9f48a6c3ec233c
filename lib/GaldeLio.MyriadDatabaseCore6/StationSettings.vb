Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A station's playout settings, kept as JSON in the database setting "Station.Settings" of
    ''' the station (see DatabaseSettings.GetStationSettings).
    ''' </summary>
    Public Class StationSettings
        ''' <summary>
        ''' The explicit values fix the number behind each member, so reordering the members does
        ''' not change the numbers.
        ''' </summary>
        Public Enum SweeperPositionEnum
            ClassicFadeZone = 0
            OverIntro = 1
        End Enum

        Public Enum AutoTrimAllowFadeModeEnum
            FadeableOnly = 0
            FadeableAndFinalProgram = 1
        End Enum

        Public Enum AutoTrimRulesEnum
            Slowest = 0
            Fastest = 1
        End Enum

        Public Class QaeSettings
            Public Property SweeperPosition As SweeperPositionEnum
            Public Property JumpToNowBeforeStarting As Boolean
            Public Property AutoRestartDelayDuration As TimeSpan = TimeSpan.FromSeconds(10)
            Public Property AutoRestartIsEnabled As Boolean = True
            Public Property PreCueDuration As TimeSpan = TimeSpan.FromSeconds(20)
            Public Property PreCueIsDelayed As Boolean
            Public Property MinimumCalculationDuration As TimeSpan = TimeSpan.FromSeconds(15)
            Public Property GoFadeDuration As TimeSpan = TimeSpan.FromSeconds(4)
            Public Property FadeAudioOnLogGo As Boolean = True
            Public Property FadeAudioOnPlayerPlay As Boolean = True
            Public Property PlayerFadeDuration As TimeSpan = TimeSpan.FromSeconds(4)
        End Class

        Public Class AutoTrimSettings
            Public Property MaxTrimLastItemDuration As TimeSpan = TimeSpan.FromSeconds(90)
            Public Property MaxTrimEachItemDuration As TimeSpan = TimeSpan.FromSeconds(10)
            Public Property MaxTrimLastItemIsEnabled As Boolean
            Public Property AudioNormalFadeDuration As TimeSpan = TimeSpan.FromSeconds(4)
            Public Property AutoTrimAllowFadeMode As AutoTrimAllowFadeModeEnum
            Public Property ForceFadeLastItemBeforeHourEnd As Boolean = True
            Public Property AutoTrimRules As AutoTrimRulesEnum
            Public Property AllowFadeItemsPreVoiceLinks As Boolean = True
            Public Property AllowFadeNonSongItemsPreVoiceLinks As Boolean = True
        End Class

        Partial Public Class SplitSettingsClass
            Inherits Stations.Settings.Connections.SettingsBase

            ''' <summary>
            ''' This is separate from the inherited Enabled flag. EffectiveEnabled reads only
            ''' Enabled, not this property.
            ''' </summary>
            Public Property IsEnabled As Boolean
            Public Property SendDumpOnGo As Boolean = True
            Public Property WaitUntilComplete As Boolean = True
            Public Property NumberHoursToQuery As Integer = 2
            ''' <summary>
            ''' Half a second, 500 ms.
            ''' </summary>
            Public Property FlagDiscrepancyDuration As TimeSpan = TimeSpan.FromSeconds(0.5)
        End Class

        Public Class LogEditingSettings
            Public Property NewItemsStopAtEnd As Boolean
        End Class

        Public Class LogDisplaySettings
            Public Property DisplayTimingFromLog As Boolean
            Public Property PreferMediaItemTitles As Boolean
            Public Property DisplayReferenceTimes As Boolean
            Public Property UseColorsFromMediaItems As Boolean
            ''' <summary>
            ''' Defaults to whichever CurrencyEnum member has the value 0.
            ''' </summary>
            Public Property AdvertsSymbol As CurrencyEnum
        End Class

        Partial Public Class SchedulingSettings
            ''' <summary>
            ''' With the defaults, entries are removed after 90 days, because removal is enabled
            ''' from the start.
            ''' </summary>
            Public Property RemoveLogEntriesAfterDays As Integer = 90
            Public Property RemoveLogEntriesIsEnabled As Boolean = True
            ''' <summary>
            ''' One hour.
            ''' </summary>
            Public Property ReportLogUnderrunningThreshold As TimeSpan = TimeSpan.FromHours(1)
        End Class

        Public Class NowPlayingSettings
            Public Property AllowManualUpdate As Boolean
            Public Property SendNextItemsCount As Integer = 1
            ''' <summary>
            ''' Reported in SendStationSettingsMetrics together with the schedule-ahead mode and the
            ''' advert flag.
            ''' </summary>
            Public Property WriteBillboardFile As Boolean
        End Class

        Public Class SegueEditorSettings
            Public Property NormaliseNewLinks As Boolean
            Public Property SetNewLinksToBeKilled As Boolean
            Public Property SetNewLinksToBeKilledAfterDays As Integer = 90
        End Class

        ''' <summary>Where scheduled logs are imported from: FirstFilePath, then Prefix + date (FilenameFormat) + Suffix.</summary>
        Public Class LogImportSettings
            Public Property IsImportEnabled As Boolean
            Public Property FirstFilePath As String = ""
            ''' <summary>
            ''' Two digits each for the year, month and day, so a default filename is six digits
            ''' followed by ".log", with no prefix.
            ''' </summary>
            Public Property FilenameFormat As String = "yyMMdd"
            Public Property Prefix As String = ""
            Public Property Suffix As String = ".log"
            ''' <summary>
            ''' Empty by default. When empty, no related-file suffix is set.
            ''' </summary>
            Public Property RelatedSuffix As String = ""
        End Class

        Public Class AutoHookSettings
            Public Property Defaults As New AutoHookParams
            Public Property IncludeAdverts As Boolean
            Public Property IncludeMediaItems As Boolean
            Public Property IncludeLinks As Boolean
            Public Property IncludeSongs As Boolean = True
            Public Property IncludeNews As Boolean
        End Class

        Public Class LibrarySettings
            Public Property ItemHistoryDisplayDays As Integer = 28
        End Class

        Public Property Qae As New QaeSettings
        Public Property AutoTrim As New AutoTrimSettings
        Public Property Split As New SplitSettingsClass
        Public Property LogEditing As New LogEditingSettings
        Public Property LogDisplay As New LogDisplaySettings
        Public Property Scheduling As New SchedulingSettings
        Public Property NowPlaying As New NowPlayingSettings
        Public Property SegueEditor As New SegueEditorSettings
        ''' <summary>
        ''' MainLogs and AdvertLogs are separate instances of the same type. Only
        ''' AdvertLogs.IsImportEnabled feeds IsAdvertScheduleOrImportEnabled.
        ''' </summary>
        Public Property MainLogs As New LogImportSettings
        Public Property AdvertLogs As New LogImportSettings
        Public Property AutoHooks As New AutoHookSettings
        Public Property Library As New LibrarySettings
        ''' <summary>
        ''' Keyed by item type. An entry is added by GetMyriadItemTypeDetails the first time that
        ''' type is asked for.
        ''' </summary>
        Public Property ItemTypeDetails As New Dictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)

        ''' <summary>The settings of one kind of log item (made when first asked for).</summary>
        Public Function GetMyriadItemTypeDetails(itemType As MyriadItemTypes) As MyriadItemTypeDetailsClass
            Dim details As MyriadItemTypeDetailsClass = Nothing
            ' Even a read-only lookup of a new type adds an entry here. Later calls return that
            ' same instance, so edits made to it stay in ItemTypeDetails.
            If Not ItemTypeDetails.TryGetValue(itemType, details) Then
                details = New MyriadItemTypeDetailsClass
                ItemTypeDetails(itemType) = details
            End If
            Return details
        End Function
    End Class
End Namespace

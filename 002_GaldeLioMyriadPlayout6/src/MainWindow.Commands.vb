Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports Prism.Commands

Partial Class MainWindow
    ''' <summary>The window's station lists and its commands, each on its handler; run once by the constructor.</summary>
    Private Sub CreateCommands()
        ' The two station lists must exist before the handler at the end of this method attaches
        ' to _ActiveStations.
        _ActiveStations = New ObservableCollection(Of MainWindowActiveStation)
        _LoggedOutActiveStations = New ObservableCollection(Of MainWindowActiveStation)

        ' Each command gets an execute handler and sometimes a can-execute check. A Prism
        ' DelegateCommand built without a can-execute check is always enabled, as the preferences,
        ' media browser, preview and several report commands are. The typed form
        ' DelegateCommand(Of T) passes the bound CommandParameter to both handlers as T.
        _CloseStationCommand = New DelegateCommand(Of ActiveStationInfo)(AddressOf ExecuteCloseStationAsync, AddressOf CanExecuteCloseStation)
        _DisplayPreferencesCommand = New DelegateCommand(AddressOf DisplayPreferences)
        _ManageMyAccountCommand = New DelegateCommand(AddressOf ManageMyAccountAsync, AddressOf CanManageMyAccount)
        ' These two settings commands take a MainWindow as their parameter.
        _PlayoutSettingsCommand = New DelegateCommand(Of MainWindow)(AddressOf ExecuteEditPlayoutSettings, AddressOf CanExecuteEditPlayoutSettings)
        _MediaEngineSettingsCommand = New DelegateCommand(Of MainWindow)(AddressOf ExecuteEditMediaEngineSettings, AddressOf CanExecuteEditMediaEngineSettings)
        _DisplayLicensingCommand = New DelegateCommand(AddressOf DisplayLicenseManager, AddressOf CanDisplayLicenseManager)
        _DisplayMediaBrowserCommand = New DelegateCommand(AddressOf DisplayMediaBrowser)
        _OpenImportWizardCommand = New DelegateCommand(AddressOf OpenImportWizard, AddressOf CanOpenImportWizard)
        _DisplayMediaPreviewCommand = New DelegateCommand(AddressOf DisplayMediaPreview)
        ' The metadata wizard reuses the import wizard's CanOpenImportWizard check, so the two are
        ' always enabled together.
        _OpenUpdateMediaMetadataWizardCommand = New DelegateCommand(AddressOf OpenUpdateMediaMetadataWizard, AddressOf CanOpenImportWizard)
        _DisplayManageMediaInfoCommand = New DelegateCommand(AddressOf DisplayManageMediaInfoAsync, AddressOf CanDisplayManageMediaInfo)
        _DisplayPlayLogsReportCommand = New DelegateCommand(AddressOf DisplayPlayLogsReport)
        ' The parameter is a nullable MyriadItemTypes, so this command can run with no item type
        ' given.
        _DisplayMostPlayedItemsReportCommand = New DelegateCommand(Of MyriadItemTypes?)(AddressOf DisplayMostPlayedItemsReport)
        _DisplayGraphicalMediaStatisticsCommand = New DelegateCommand(AddressOf DisplayGraphicalMediaStatistics)
        _DisplayMediaReportCommand = New DelegateCommand(AddressOf DisplayMediaReport, AddressOf CanExecuteDisplayMediaReport)
        _DisplayMediaFutureMovesCommand = New DelegateCommand(AddressOf DisplayMediaFutureMoves, AddressOf CanDisplayMediaFutureMoves)
        _RunScheduleWarningsReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduleWarningsReport, AddressOf CanExecuteRunScheduleWarningsReport)
        _RunScheduledLogListenerRequestsReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduledLogListenerRequestsReport, AddressOf CanExecuteRunScheduledLogListenerRequestsReport)
        _RunClockAssignmentReportCommand = New DelegateCommand(AddressOf RunClockAssignmentReport, AddressOf CanRunClockAssignmentReport)
        _RunTopSongRuleFailsReportCommand = New DelegateCommand(AddressOf RunTopSongRuleFailsReport, AddressOf CanRunTopSongRuleFailsReport)
        _RunTopLinkRuleFailsReportCommand = New DelegateCommand(AddressOf RunTopLinkRuleFailsReport, AddressOf CanRunTopLinkRuleFailsReport)
        ' The duplicate media and schedule summary reports have no can-execute check, so they are
        ' always enabled. They are also absent from the refresh list below.
        _RunDuplicateMediaReportCommand = New DelegateCommand(AddressOf ExecuteRunDuplicateMediaReport)
        _RunScheduleSummaryReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduleSummaryReport)
        _RunScheduleDiscrepanciesReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduleDiscrepanciesReport, AddressOf CanExecuteRunScheduleDiscrepanciesReport)
        _RunAiVoiceLinkCreationReportCommand = New DelegateCommand(AddressOf ExecuteAiVoiceLinkCreationReport, AddressOf CanExecuteAiVoiceLinkCreationReport)
        _RunScheduledHourInfoReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduledHourInfoReport, AddressOf CanExecuteRunScheduledHourInfoReport)
        _CheckForUpdatesCommand = New DelegateCommand(AddressOf CheckForUpdatesAsync)
        _HideDemoPackBarCommand = New DelegateCommand(AddressOf HideDemoPackBar)
        _NeverShowDemoBarCommand = New DelegateCommand(AddressOf NeverShowDemoBar)
        _DownloadDemoPackCommand = New DelegateCommand(AddressOf DownloadDemoPackAsync)
        ' Its parameter is the LiveReadScriptInfo of the script to show.
        _ShowLiveReadScriptCommand = New DelegateCommand(Of MyriadDatabaseBase.LiveReadScriptInfo)(AddressOf ExecuteShowLiveReadScript)

        ' Each station-scoped command takes the MainWindowActiveStation that its menu item is
        ' bound to. One command instance therefore serves every station, and its parameter says
        ' which station.
        _ReloadStationSettingsCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf ExecuteReloadStationSettingsAsync, AddressOf CanExecuteReloadStationSettings)
        _EditAutoPlayerScheduleCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf ExecuteEditAutoPlayerSchedule, AddressOf CanExecuteEditAutoPlayerSchedule)
        _EditClockAssignmentsCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf ExecuteEditClockAssignments, AddressOf CanExecuteEditClockAssignments)
        _EditStationRulesCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf EditStationRules, AddressOf CanEditStationRules)
        _ImportAdvertLogsCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf ImportAdvertLogs, AddressOf CanImportAdvertLogs)
        ' The song and link deck commands share CanShowCategoryDecks, so both are enabled under
        ' the same condition.
        _ShowSongCategoryDecksCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf ShowSongCategoryDecks, AddressOf CanShowCategoryDecks)
        _ShowLinkCategoryDecksCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf ShowLinkCategoryDecks, AddressOf CanShowCategoryDecks)
        _ShowItemHistoriesCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf ShowItemHistories)
        _DisplayAdvertManagementCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf DisplayAdvertManagement, AddressOf CanDisplayAdvertManagement)
        _ReplicateCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf Replicate, AddressOf CanReplicate)
        _BrowseRemoteMediaCommand = New DelegateCommand(Of MainWindowActiveStation)(AddressOf BrowseRemoteMedia, AddressOf CanBrowseRemoteMedia)

        ' The reports on the first open station are offered while a station is open.
        AddHandler _ActiveStations.CollectionChanged,
            Sub()
                ' Every add, remove or reset of _ActiveStations raises CanExecuteChanged on these
                ' eight reports, so WPF asks their can-execute checks again. A new report that
                ' depends on an open station must be added to this list, or its enabled state
                ' won't follow station changes.
                For Each reportCommand As DelegateCommand In {RunScheduleWarningsReportCommand, RunScheduledLogListenerRequestsReportCommand, RunClockAssignmentReportCommand, RunTopSongRuleFailsReportCommand,
                                     RunTopLinkRuleFailsReportCommand, RunScheduleDiscrepanciesReportCommand, RunAiVoiceLinkCreationReportCommand, RunScheduledHourInfoReportCommand}
                    reportCommand.RaiseCanExecuteChanged()
                Next
            End Sub
    End Sub

    ''' <summary>An opened station as the station menu shows it, with the window's station commands.</summary>
    Private Function CreateMainWindowActiveStation(station As ActiveStationInfo) As MainWindowActiveStation
        ' The wrapper holds references to the window's shared command instances, not copies.
        ' CreateCommands must therefore have run before any station is wrapped, or the wrapper's
        ' commands are Nothing.
        Return New MainWindowActiveStation With {
            .ActiveStationInfo = station,
            .EditAutoPlayerScheduleCommand = EditAutoPlayerScheduleCommand,
            .EditClockAssignmentsCommand = EditClockAssignmentsCommand,
            .EditStationRulesCommand = EditStationRulesCommand,
            .EditStationStationSettingsCommand = EditStationStationSettingsCommand,
            .EditDatabaseAttributesCommand = EditDatabaseAttributesCommand,
            .ReloadStationSettingsCommand = ReloadStationSettingsCommand,
            .ReplicateCommand = ReplicateCommand,
            .BrowseRemoteMediaCommand = BrowseRemoteMediaCommand,
            .SetStationNowPlayingCommand = SetStationNowPlayingCommand,
            .ShowSongCategoryDecksCommand = ShowSongCategoryDecksCommand,
            .ShowLinkCategoryDecksCommand = ShowLinkCategoryDecksCommand,
            .DisplayAdvertManagementCommand = DisplayAdvertManagementCommand,
            .ShowItemHistoriesCommand = ShowItemHistoriesCommand,
            .ImportAdvertLogsCommand = ImportAdvertLogsCommand}
    End Function
End Class

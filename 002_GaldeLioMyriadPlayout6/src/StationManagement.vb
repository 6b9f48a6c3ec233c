Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6

''' <summary>What a user changes about an open station.</summary>
Public Class StationManagement
    ''' <summary>Edits the list the station's auto player plays (media ids, one a line); the player then starts again on it.</summary>
    Public Shared Async Function EditAutoPlayerScheduleAsync(owner As Window, station As ActiveStationInfo) As Task
        Dim context = station?.AutoPlayerContext
        If context?.Settings Is Nothing Then Return
        Dim ids As New TextBox With {.Text = String.Join(Environment.NewLine, context.Settings.MediaIds), .AcceptsReturn = True, .Height = 300, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(0, 8, 0, 0)}
        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        panel.Children.Add(ids)
        panel.Children.Add(ok)
        Dim window As New Window With {.Title = $"{station.StationInfo.StationName} auto player", .Width = 300, .SizeToContent = SizeToContent.Height, .Content = panel, .Owner = owner}
        AddHandler ok.Click, Sub() window.DialogResult = True
        If window.ShowDialog() <> True Then Return
        Dim mediaId As Integer
        context.Settings.MediaIds.Clear()
        context.Settings.MediaIds.AddRange(ids.Text.Split({ControlChars.Cr, ControlChars.Lf, ","c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(t) Integer.TryParse(t.Trim, mediaId)).Select(Function(t) CInt(t.Trim)))
        If Not context.Settings.Write() OrElse context.AutoPlayerEngine Is Nothing Then Return
        Await context.AutoPlayerEngine.StopAsync()
        context.AutoPlayerEngine.Start()
    End Function

    ''' <summary>Opens the station's clock assignments (which clock plays in which hour) to edit.</summary>
    Public Shared Function EditClockAssignmentsAsync(owner As Window, station As ActiveStationInfo) As Task
        If station?.StationInfo Is Nothing Then Return Task.CompletedTask
        Dim window As New MyriadDatabaseCore6.UI.Schedule.ClockAssignmentSetWindow(My.Application.MyriadDatabase, station.StationInfo.StationId) With {.Title = $"{station.StationInfo.StationName} clock assignments", .Owner = owner}
        window.Show()
        Return Task.CompletedTask
    End Function

    ''' <summary>Edits the station's scheduling rules (its scheduling settings) and writes them; True when they were changed.</summary>
    Public Shared Async Function EditStationRulesAsync(sender As Object, station As StationInfo, element As MyriadDatabaseCore6.Schedule.IScheduleElement) As Task(Of Boolean)
        Dim database = My.Application.MyriadDatabase
        If database Is Nothing OrElse station Is Nothing Then Return False
        Dim settings = database.GetStationSettings(station.StationId)
        Dim editor As New SettingsEditorWindow(TryCast(sender, FrameworkElement), $"{station.StationName} rules", {New KeyValuePair(Of String, Object)("Scheduling", settings.Scheduling)})
        If editor.ShowDialog() <> True Then Return False
        database.DatabaseSettings.StoreStationSettings()
        Return Await database.WriteDatabaseSettingsAsync(database.DatabaseSettings)
    End Function

    ''' <summary>Whether the station has a database to show category decks from.</summary>
    Public Shared Function CanShowCategoryDecks(station As ActiveStationInfo) As Boolean
        Return station?.MyriadDatabase IsNot Nothing
    End Function

    ''' <summary>Shows the media wall of the station's database at the first item of the kind (a deck of titles or serial links).</summary>
    Public Shared Async Sub ShowCategoryDeckBrowser(owner As Window, station As ActiveStationInfo, itemType As MediaItemTypes)
        If Not CanShowCategoryDecks(station) Then Return
        Dim database As MyriadDatabase = station.MyriadDatabase
        Dim items = Await database.Media.ReadItemsRangeAsync(1, database.MaxMediaId, 0, 0, True, MediaItemAdditionalInfoEnum.None, MediaItemExtraInfoEnum.None, False)
        Dim first = items?.FirstOrDefault(Function(i) i.ItemType = itemType)
        DbCoreUIShared.ShowSharedMediaBrowser(database, 0, Nothing, owner, If(first?.MediaId, 0), MediaContentTypesEnum.Audio)
    End Sub

    ''' <summary>Opens the station's scheduling rules.</summary>
    Public Shared Function ShowStationRulesBrowserAsync(owner As Window, station As ActiveStationInfo) As Task(Of Boolean)
        If station Is Nothing Then Return Task.FromResult(False)
        Return EditStationRulesAsync(owner, station.StationInfo, New MyriadDatabaseCore6.Schedule.Rules.StationRules(station.StationInfo.StationId))
    End Function

    ''' <summary>Merges the station's advert logs into its next day of hours and shows how it went.</summary>
    Public Shared Async Function ImportAdvertLogsAsync(owner As Window, station As ActiveStationInfo) As Task
        Dim log = TryCast(station?.MyriadLog, MyriadLog)
        If log Is Nothing Then Return
        Dim startHour = Date.UtcNow
        Dim result = Await log.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(startHour, startHour.AddDays(1), False, owner, ScheduleReasonEnum.Auto), MyriadLog.ImportLogReportingEnum.None, owner)
        MessageBox.Show(owner, result.GetResultsString, station.StationInfo.StationName, MessageBoxButton.OK, If(result.Success, MessageBoxImage.Information, MessageBoxImage.Warning))
    End Function
End Class

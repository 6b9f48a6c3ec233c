Imports System.Windows
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>Station tasks of the program's menus: the station's scheduling rules and its category decks.</summary>
    Public NotInheritable Class StationManagement
        Private Sub New()
        End Sub

        ''' <summary>Edits the station's scheduling rules (its scheduling settings) and writes them; True when they were changed.</summary>
        Public Shared Async Function EditStationRulesAsync(sender As Object, station As StationInfo, element As Schedule.IScheduleElement) As Task(Of Boolean)
            Dim database = DbCoreUIShared.SharedPrimaryMyriadDatabase
            If database Is Nothing OrElse station Is Nothing Then Return False
            Dim settings = database.GetStationSettings(station.StationId)
            Dim editor As New SettingsEditorWindow(TryCast(sender, FrameworkElement), $"{station.StationName} rules", {New KeyValuePair(Of String, Object)("Scheduling", settings.Scheduling)})
            If editor.ShowDialog() <> True Then Return False
            database.DatabaseSettings.StoreStationSettings()
            Return Await database.WriteDatabaseSettingsAsync(database.DatabaseSettings)
        End Function

        ''' <summary>Whether the program's active station (its MyriadDatabase is read) has a database to show decks from.</summary>
        Public Shared Function CanShowCategoryDecks(activeStation As Object) As Boolean
            Return activeStation IsNot Nothing AndAlso activeStation.MyriadDatabase IsNot Nothing
        End Function

        ''' <summary>Shows the media wall of the active station's database at the first item of the kind (a deck of titles or serial links).</summary>
        Public Shared Async Sub ShowCategoryDeckBrowser(owner As FrameworkElement, activeStation As Object, itemType As MediaItemTypes)
            If Not CanShowCategoryDecks(activeStation) Then Return
            Dim database As MyriadDatabase = activeStation.MyriadDatabase
            Dim items = Await database.Media.ReadItemsRangeAsync(1, database.MaxMediaId, 0, 0, True, MediaItemAdditionalInfoEnum.None, MyriadMediaEngineCore6.MediaItemExtraInfoEnum.None, False)
            Dim first = items?.FirstOrDefault(Function(i) i.ItemType = itemType)
            DbCoreUIShared.ShowSharedMediaBrowser(database, 0, Nothing, If(owner Is Nothing, Nothing, Window.GetWindow(owner)), If(first?.MediaId, 0), MediaContentTypesEnum.Audio)
        End Sub
    End Class
End Namespace

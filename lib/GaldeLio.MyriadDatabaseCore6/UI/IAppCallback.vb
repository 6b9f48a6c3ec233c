Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' What the program hands the libraries' views and windows: it wires tiles to its services,
    ''' edits and cues items, logs directory events, owns the docked progress bar and opens report items.
    ''' </summary>
    Public Interface IAppCallback
        Enum RequestProgressBarStyleEnum
            ProgressBarOnly
            MultiLine
        End Enum

        Delegate Function OpenReportItemMethod(sender As Object, reportItem As Object) As Task

        Sub SetupViewTile(newTile As IViewTile, databaseBase As MyriadDatabaseBase, stationId As Integer)
        Sub TeardownViewTile(viewTile As IViewTile)
        Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)
        Function QuickCueMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)
        Sub AddEventToDirectoryAsync(eventItem As EventItem)
        Sub EditItem(sender As Object, editArgs As IViewTileEditable.EditItemEventArgs)
        Function TerminateMediaEngineAsync(engine As MediaEngine) As Task
        Function RequestDockedProgressBar(sender As Object, style As RequestProgressBarStyleEnum) As ProgressClass
        Sub DisplayDockedProgressBar(sender As Object, progress As ProgressClass)
        Sub ReleaseDockedProgressBar(sender As Object, progress As ProgressClass)
        ReadOnly Property OpenReportItemDelegate As OpenReportItemMethod
    End Interface
End Namespace

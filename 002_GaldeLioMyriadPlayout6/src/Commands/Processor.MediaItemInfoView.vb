Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.UI

Namespace Commands
Partial Public Class Processor

    ' The information page of an item that each MediaItemInfoView verb opens.
    Private Const UIProviderDiscoOptionTabs As String = "Disco"
    Private Const UIProviderPollOptionTabs As String = "Poll"
    Private Const UIProviderWebOptionTabs As String = "Web"
    Private Const UIProviderCommentOptionTabs As String = "Comment"
    Private Const UIProviderProgramAuditions As String = "ProgramAuditions"

    ''' <summary>
    ''' Opens the information window of the item with that cart id for the station, on the page asked
    ''' for (optionTabs names it; Nothing for the item's properties).
    ''' </summary>
    Private Function ShowMediaItemInfoView(stationId As String, cartId As String, optionTabs As String, caption As String) As PerformResult
        Dim app = My.Application
        If app.MyriadDatabase Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.NotAvailable, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
        Dim item = app.MyriadDatabase.Media.ReadItem(CInt(Val(cartId)), True)
        If item Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
        Dim station As ActiveStationInfo = Nothing
        app.ActiveStations.TryGetValue(CInt(Val(stationId)), station)
        Dim infoWindow As New MediaItemInformationWindow(app.MyriadDatabase, CInt(Val(stationId)), app.MediaEngine, station?.Qae, app.DirectoryDatabase, Nothing, app) With {
            .Owner = app.MainWindow,
            .Title = If(optionTabs Is Nothing, caption, $"{caption} ({optionTabs})")}
        infoWindow.DisplayItemAsync(item)
        infoWindow.InfoViewControl.SelectPage(optionTabs)
        infoWindow.Show()
        Return New PerformResult(PerformResult.ResultEnum.Accepted)
    End Function

    ''' <summary>Opens the media editor on its own, with no item (the MediaEditor verb passes no parameters).</summary>
    Private Function OpenSingleMediaEditorView(objectVerb As String, parametersArray() As String) As PerformResult
        Dim app = My.Application
        If app.MyriadDatabase Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.NotAvailable, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
        Dim editor As New MediaPreviewWindow(app.MyriadDatabase, app.ActiveStations.Keys.FirstOrDefault, Nothing, app) With {.Owner = app.MainWindow}
        editor.Show()
        Return New PerformResult(PerformResult.ResultEnum.Accepted)
    End Function

End Class
End Namespace

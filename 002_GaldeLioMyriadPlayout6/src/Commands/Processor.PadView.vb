Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
    Partial Public Class Processor
        ''' <summary>
        ''' PadView.Verb(StationId, Value): Clear, SetHookMode, SetLoopMode, AddMedia and Send, carried
        ''' out on the station's pad view by PadViewCommandState.
        ''' </summary>
        Public Overrides Function HandlePadViewCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            ' A blank verb returns NoVerb. The result is wrapped in a completed task because the
            ' method returns a Task but is not Async.
            If String.IsNullOrWhiteSpace(objectVerb) Then Return Task.FromResult(New PerformResult(PerformResult.ResultEnum.NoVerb, My.Resources.CommandResources.NoVerbText))
            Dim commandType As PadViewCommandTypeEnum
            ' The verb must parse case-insensitively as a PadViewCommandTypeEnum name. Any other
            ' verb goes to the base handler.
            If Not [Enum].TryParse(objectVerb, True, commandType) Then Return MyBase.HandlePadViewCommandAsync(objectVerb, parametersArray)
            ' The station id comes from the first parameter, or from "" when there are no
            ' parameters. The whole array, station id included, is kept for the command.
            Dim state As New PadViewCommandState With {
                .StationId = GetStationId(If(parametersArray.Length = 0, "", parametersArray(0)), True),
                .CommandType = commandType, .Parameters = parametersArray, .Verb = objectVerb}
            ' Only the start of PerformCommandAsync runs synchronously on the UI thread. Its task
            ' is returned to the caller, who awaits it.
            Return My.Application.Dispatcher.Invoke(Function() state.PerformCommandAsync())
        End Function
    End Class
End Namespace

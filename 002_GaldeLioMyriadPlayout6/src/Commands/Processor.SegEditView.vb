Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
    Partial Public Class Processor
        ''' <summary>
        ''' SegEditView.Verb,StationId: the verb names the segue editor action, carried out on the
        ''' station's segue editor by HandleSegEditViewCommand(station, action, source).
        ''' </summary>
        Public Overrides Function HandleSegEditViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
            ' A blank verb returns NoVerb before the parameters are read.
            If String.IsNullOrWhiteSpace(objectVerb) Then Return New PerformResult(PerformResult.ResultEnum.NoVerb, My.Resources.CommandResources.NoVerbText)
            Dim commandType As SegEditViewCommandTypeEnum
            ' Verbs that are not a SegEditViewCommandTypeEnum name (ignoring case) go to the base
            ' handler.
            If Not [Enum].TryParse(objectVerb, True, commandType) Then Return MyBase.HandleSegEditViewCommand(objectVerb, parametersArray)
            ' Both a Nothing array and an empty array fall back to "", so the station lookup
            ' always gets a string.
            Dim activeStation = GetActiveStation(If(parametersArray Is Nothing OrElse parametersArray.Length = 0, "", parametersArray(0)))
            ' The station is checked here, off the UI thread, so an unknown or closed station
            ' fails before any dispatch.
            If activeStation Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, My.Resources.CommandResources.StationIdNotValidOrStationNotOpenText)
            ' The action runs on the UI thread through the overload that takes the station. The
            ' original verb is passed on as its source.
            Return My.Application.Dispatcher.Invoke(Function() HandleSegEditViewCommand(activeStation, commandType, objectVerb))
        End Function
    End Class
End Namespace

Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
    Partial Public Class Processor
        ''' <summary>Layouts.Select(Name): shows the local layout whose file is named Name (LayoutSelectionState).</summary>
        Public Overrides Function HandleLayoutsCommand(objectVerb As String, parametersArray() As String) As PerformResult
            ' An empty or blank verb is rejected with NoVerb before anything else is checked.
            If String.IsNullOrWhiteSpace(objectVerb) Then Return New PerformResult(PerformResult.ResultEnum.NoVerb, My.Resources.CommandResources.NoVerbText)
            ' This override handles only Select, matched case-insensitively; any other verb goes
            ' to the base class's handler.
            If Not objectVerb.Equals("Select", StringComparison.OrdinalIgnoreCase) Then Return MyBase.HandleLayoutsCommand(objectVerb, parametersArray)
            ' Select needs the layout name as its first parameter, so an empty array returns
            ' NoParametersSupplied.
            If parametersArray.Length = 0 Then Return New PerformResult(PerformResult.ResultEnum.NoParametersSupplied, My.Resources.GeneralResources.NoParametersText)
            ' Dispatcher.Invoke runs the lookup and the selection on the UI thread, and blocks
            ' until the lambda's result comes back.
            Return My.Application.Dispatcher.Invoke(
                Function()
                    Dim layouts = My.Application.LayoutManager.AllLocalLayoutInfos
                    Dim selection As New LayoutSelectionState With {.LayoutName = parametersArray(0)}
                    ' The chosen layout is the first local one that selection.IsMatchingLayout
                    ' accepts for the requested name.
                    selection.Layout = layouts.FirstOrDefault(AddressOf selection.IsMatchingLayout)
                    If selection.Layout Is Nothing Then
                        Dim names As New Lambdas
                        ' With no match, the error lists every local layout name, joined by ", ".
                        ' For example, layouts named A and B give "A, B".
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, String.Format(My.Resources.CommandResources.LayoutNotFoundValidValuesColonText, String.Join(", ", layouts.Select(AddressOf names.GetLayoutName))))
                    End If
                    ' The layout is selected only after a match has been found.
                    selection.SelectLayout()
                    Return New PerformResult(PerformResult.ResultEnum.Accepted)
                End Function)
        End Function
    End Class
End Namespace

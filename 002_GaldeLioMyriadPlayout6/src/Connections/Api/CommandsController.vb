' Runs a command string through the application's command processor in response to an HTTP PUT
' that requires a write-permitted API key. Metrics are always recorded through one static
' instance, the only one built with isSharedInstance True. Counters and events therefore collect
' in a single ObjectWatcher instead of in each per-request controller.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Connections.Api
    Public Class CommandsController
        Inherits ApiController

        Private Shared ReadOnly SharedInstance As New CommandsController(True)

        ''' <summary>
        ''' Set only when the constructor receives True, so it is Nothing on per-request instances
        ''' and must be reached through SharedInstance.
        ''' </summary>
        Friend SharedMetrics As ObjectWatcher

        Public Sub New()
        End Sub

        Public Sub New(isSharedInstance As Boolean)
            If isSharedInstance Then
                SharedMetrics = New ObjectWatcher(Me, True, True)
            End If
        End Sub

        <HttpPut>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function Execute(commandText As String) As Task(Of ObjectResult(Of PerformResult))
            Try
                ' Metrics are recorded before the processor check, so rejected calls are counted
                ' too.
                SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "Execute")
                SharedInstance.SharedMetrics.TrackEvent("Execute", GetPropertiesFromPairsArray("commandText", commandText))

                If My.Application?.CommandProcessor Is Nothing Then
                    ' With no command processor, the caller gets a result with a Nothing value and
                    ' a localised message instead of an exception.
                    Return New ObjectResult(Of PerformResult)(Nothing, Localisation.My.Resources.GeneralResources.NoCommmandProcessorText)
                End If

                Dim commandProcessor As Commands.Processor = My.Application.CommandProcessor

                Dim commandResult = Await commandProcessor.PerformCommandAsync(commandText, Nothing, ProcessorBase.CommandSourceEnum.RestApi)

                Return New ObjectResult(Of PerformResult)(commandResult)
            Catch ex As Exception
                ' Any exception, including one from metrics tracking, is returned wrapped in the
                ' result.
                Return New ObjectResult(Of PerformResult)(ex)
            End Try
        End Function
    End Class
End Namespace

' Serves a server-streaming gRPC call that keeps a caller subscribed to media engine events while
' the stream stays open. After checking login and finding the engine, it wraps the stream in a
' client object and adds it to a shared list guarded by a semaphore. It then logs the connection
' and awaits activation. Afterwards the client is removed under the same semaphore, shut down and
' the host's client count lowered.
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6.MediaEngine
Imports GaldeLio.MyriadCoreGrpc6
Imports Grpc.Core
Imports GaldeLio.Common6
Imports System.Collections.Concurrent
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineHost6.Connections.SignalR

Namespace Connections.GrpcConnections
  Partial Public Class EngineHostManagerGrpc
    Inherits MediaEngineBase

    ''' <summary>
    ''' The returned task completes only after ActivateAsync ends, so the response stream stays open
    ''' for the whole subscription.
    ''' </summary>
    Public Overrides Async Function SetupCallbackEventsConnection(request As SetupCallbackRequest, responseStream As IServerStreamWriter(Of EventDataResponse), context As ServerCallContext) As Task
      If _IsAuthenticated = False Then
        Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
      End If

      Dim myEngine As GaldeLio.MyriadMediaEngineCore6.MediaEngine = GetMyMediaEngine()

      If myEngine Is Nothing Then
        Throw New RpcException(New Status(StatusCode.NotFound, My.Resources.MediaResources.NoMediaEngineFoundText))
      End If

      Using myClient = New MediaEngineGrpcClient(myEngine, request, responseStream, context)
        ' The semaphore serialises changes to EventStreamClients, and releasing it in Finally
        ' keeps later callers from waiting forever.
        Await EventStreamClientsSemaphore.WaitAsync()
        Dim myConnectionDetails As String
        Try
          Call EventStreamClients.Add(myClient)
        Catch ex As Exception

        Finally
          EventStreamClientsSemaphore.Release()
        End Try

        ' Paired with DecrementClientCount in the last Finally, so the count drops even if removal
        ' or shutdown throws.
        EngineHostManager.IncrementClientCount()

        myConnectionDetails = myClient.GetConnectionDetails()
        MediaEngCoreShared.AppLog?.Add(AppLogItemStruct.SourceTypeEnum.Host, "(GRPC)", String.Format(My.Resources.GeneralResources.ValueConnectedText, myConnectionDetails))
        Try

          Dim actResult = Await myClient.ActivateAsync()

          ' Comparing with "" treats Nothing as empty, so a missing result or blank message is not
          ' logged.
          If actResult?.FailOrExceptionMessage > "" Then
            MediaEngCoreShared.AppLog?.Add(AppLogItemStruct.SourceTypeEnum.Host, "(GRPC)", actResult.FailOrExceptionMessage)
          End If

        Catch ex As OperationCanceledException
          ReportError("during SetupCallbackEventsConnection, the operation was cancelled", ex, True)
        Catch ex As Exception
          ReportError("during SetupCallbackEventsConnection", ex, True)
        Finally
          MediaEngCoreShared.AppLog?.Add(AppLogItemStruct.SourceTypeEnum.Host, "(GRPC)", String.Format(My.Resources.GeneralResources.ValueDisconnectedText, myConnectionDetails))

        End Try
        ' Cleanup runs however activation ended, before Using disposes the client.
        Await EventStreamClientsSemaphore.WaitAsync()
        Try
          Call EventStreamClients.Remove(myClient)
          Await myClient.ShutdownAsync()
        Catch ex As Exception
          ReportError("during SetupCallbackEventsConnection shutdown", ex, True)
        Finally
          EngineHostManager.DecrementClientCount()
          EventStreamClientsSemaphore.Release()

        End Try
      End Using

    End Function

  End Class
End Namespace

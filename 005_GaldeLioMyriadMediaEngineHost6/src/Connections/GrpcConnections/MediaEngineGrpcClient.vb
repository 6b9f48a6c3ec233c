Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6
Imports MediaEngine = GaldeLio.MyriadMediaEngineCore6.MediaEngine
Imports GaldeLio.MyriadMediaEngineCore6.Connections.GrpcConnections
Imports Grpc.Core


Namespace Connections.GrpcConnections

#Region "MediaEngineClient(GPRC) class"

  ''' <summary>
  ''' Class handles the Grpc Client 
  ''' </summary>
  Friend Class MediaEngineGrpcClient
    Implements IDisposable


    ''' <summary>
    ''' The media engine that this connection is associated with 
    ''' </summary>
    Private WithEvents _Engine As MediaEngine

    Private _PlayerHosts As New List(Of MediaPlayerHostGrpc)     ' Associated Players that we want to be notified about.

    Private _SubscribeRequest As SetupCallbackRequest   ' The associated client subscription 
    Private _ResponseStream As Global.Grpc.Core.IServerStreamWriter(Of EventDataResponse)
    Private _Context As Global.Grpc.Core.ServerCallContext


    Private _GrpcCallbackChannel As Global.Grpc.Core.Channel         ' GRpc Channel callback
    Private _GrpcCallbackClient As MediaEngineCallback.MediaEngineCallbackClient


#Region "GRPC Related Event Handlers"

    ''' <summary>
    ''' The media engine has reported some new play logs have been added 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub _Engine_NewPlayLogsAvailableEvent(sender As MediaEngine, e As MediaEngine.NewPlayLogsAvailableEventArgs) Handles _Engine.NewPlayLogsAvailableEvent
      Dim Client As MediaEngineCallback.MediaEngineCallbackClient = _GrpcCallbackClient
      If Client Is Nothing Then Return
      Try
        Await Client.NewPlayLogsAvailableAsync(New NewPlayLogsRequest With {.NumberPlayLogs = e.Count})
      Catch ex As Exception
        ___BRDebug.ReportError("notifying the callback client of new play logs", ex, True)
      End Try
    End Sub

    ''' <summary>
    ''' Handle changes to the fallback list status 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub _Engine_FallbackListStateChanged(sender As MediaEngine, e As MediaEngine.FallbackStateChangedArgs) Handles _Engine.FallbackListStateChanged
      Dim Client As MediaEngineCallback.MediaEngineCallbackClient = _GrpcCallbackClient
      If Client Is Nothing Then Return
      Try
        Await Client.FallbackListStateChangedAsync(New FallbackListStateChangedRequest With {.IsRunning = e.IsRunning})
      Catch ex As Exception
        ___BRDebug.ReportError("notifying the callback client of the fallback list state", ex, True)
      End Try
    End Sub

#End Region


#Region "Initialisation and Construction"

    ''' <summary>
    ''' Grpc Client constructor 
    ''' </summary>
    ''' <param name="engine"></param>
    ''' <param name="request"></param>
    ''' <param name="responseStream"></param>
    ''' <param name="context"></param>
    Public Sub New(ByVal engine As MediaEngine, request As SetupCallbackRequest, responseStream As Global.Grpc.Core.IServerStreamWriter(Of EventDataResponse), context As Global.Grpc.Core.ServerCallContext)

      _Engine = engine

      Dim IsPublic As Boolean = request.Regularity = SetupCallbackRequest.Types.RegularityEnum.Public
      _SubscribeRequest = request
      _ResponseStream = responseStream
      _Context = context

      ' Connect the callback handler so we can get 
      For Each Player As MediaPlayerBase In engine.MediaPlayers.Players.Values
        Dim Host As New MediaPlayerHostGrpc(-1, Player, IsPublic) With {
            .GetGrpcCallbackClientHandler = AddressOf GetGrpcCallbackClient
          }
        _PlayerHosts.Add(Host)
      Next
    End Sub


    ''' <summary>
    ''' Get the callback client
    ''' </summary>
    ''' <returns></returns>
    <CodeAnalysis.SuppressMessage("Style", "IDE0002")>
    Public Function GetGrpcCallbackClient() As MediaEngineCallback.MediaEngineCallbackClient
      Return _GrpcCallbackClient
    End Function


#End Region

#Region "IDisposable pattern"

    ''' <summary>
    ''' <see cref="IDisposable" /> Dispose Code
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(disposing:=True)
      GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' Standard IDisposable Dispose Impl.
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
        If disposing Then
          ShutdownAsync()   'disposing; just shutdown.
        End If
        Me.disposedValue = True
      End If
    End Sub
#End Region

#Region "Connecting and communication to callback client"

    ''' <summary>
    ''' Actually try to connect back to the client callback
    ''' </summary>
    Public Async Function ActivateAsync() As Task(Of BooleanResult)

      ' Do connection here
      Dim PeerParseIndex As Integer
      Dim PeerAddress As String = ParseLine(_Context.Peer, 0, ":", PeerParseIndex, True, True)

      If PeerParseIndex < 0 Then
        Return New BooleanResult() With {.FailMessage = My.Resources.MediaResources.CouldNotDetermineConnectingClientsAddressErrorText}
      End If

      Dim CallbackAddress As String = Nothing

      Select Case PeerAddress.ToLower
        Case "ipv6"
          CallbackAddress = _Context.Peer.Substring(PeerParseIndex)
          Dim IPAddr As Net.IPAddress = Nothing
          If Net.IPAddress.TryParse(CallbackAddress, IPAddr) = False Then
            Return New BooleanResult() With {.FailMessage = My.Resources.MediaResources.CouldNotDetermineConnectingClientsAddressErrorText}
          End If
          CallbackAddress = "[" & IPAddr.ToString & "]"
        Case Else
          CallbackAddress = _Context.Peer.Split(":"c)(1)
      End Select


      If String.IsNullOrWhiteSpace(CallbackAddress) Then
        Return New BooleanResult() With {.FailMessage = My.Resources.MediaResources.CouldNotDetermineConnectingClientsAddressErrorText}
      End If

      Dim CallbackPort As Integer = _SubscribeRequest.CallbackPortNumber
      If CallbackPort <= 0 Then CallbackPort = 9182
      Dim ConnectionString As String = $"{CallbackAddress}:{CallbackPort.ToInvariantString}"

      ' Use grpc client/channel representing a server
      ' Replaced with dedicated subscription "callback" connection 

      ' Connect to our Media engine callback channel 
      While _Context.CancellationToken.IsCancellationRequested = False
        Try
          Dim options As List(Of ChannelOption) = MediaEngCoreShared.GetGrpcOptions(MediaEngCoreShared.GetGrpcOptionsEnum.Server_Callback)
          _GrpcCallbackChannel = New Channel(ConnectionString, ChannelCredentials.Insecure, options)
          Exit While
        Catch e As RpcException
          ___BRDebug.ReportError("creating the callback channel", e, True)
        Catch ex As Exception
          Return New BooleanResult(ex) With {.FailMessage = ___BRDebug.ReportError(My.Resources.MediaResources.ConnectingBackToMyriadPlayoutInstanceText, ex, False)}
        End Try
        Await Task.Delay(5000)
      End While

      While _Context?.CancellationToken.IsCancellationRequested = False
        Try

          ' Tell the media engine we have a new client 
          My.Application.MediaEngineServer.AddHistoryItemEvent(AppLogItemStruct.SourceTypeEnum.Communications, "(GRPC)", String.Format(My.Resources.MediaResources.ConnectingBackToCallerValueText, ConnectionString), MediaEngCoreShared.LoggingLevelEnum.Normal)

          ' Setup our callback client 
          _GrpcCallbackClient = New MediaEngineCallback.MediaEngineCallbackClient(_GrpcCallbackChannel)

          ' Get the clients version 
          Dim VersionResponse As GetVersionResponse = Await _GrpcCallbackClient.GetCallbackApplicationVersionAsync(New NoArgs)
          If VersionResponse IsNot Nothing Then
            ' report Success
            My.Application.MediaEngineServer.AddHistoryItemEvent(AppLogItemStruct.SourceTypeEnum.Communications, "(GRPC)", String.Format(My.Resources.MediaResources.ConnectedBackToCallerAppVersionText, _SubscribeRequest.ApplicationName, VersionResponse.AssemblyVersion), MediaEngCoreShared.LoggingLevelEnum.Normal)
          End If

          ' Wait till cancelled. 
          _Context.CancellationToken.WaitHandle.WaitOne()

          ' Get reason?
          ___BRDebug.Append($"MediaEngineGrpcClient_ActivateAsync WaitHandled triggered: CancellationTokenState '{_Context?.CancellationToken.IsCancellationRequested}'", DebugMode.Grpc, DebugIndent.None)
          If _Context?.CancellationToken.IsCancellationRequested Then
            ' Actually cancelled.
            Return New BooleanResult(True)
          End If
        Catch e As RpcException
          ___BRDebug.ReportError("creating/testing the callback client", e, True)
        Catch ex As Exception
          Dim ErrorMessage As String = ___BRDebug.ReportError("connecting back to the Remote Media Engine client", ex, True)
          Return New BooleanResult(ex) With {.FailMessage = ErrorMessage}
        End Try
        Await Task.Delay(2000)
      End While


      Return New BooleanResult(True)

    End Function

    ''' <summary>
    ''' Force a shutdown of the channel 
    ''' </summary>
    ''' <returns></returns>
    Friend Async Function ShutdownAsync() As Task

      ' Detach any player connections 
      If _PlayerHosts IsNot Nothing Then
        For Each ItemPlayerHost In _PlayerHosts
          ItemPlayerHost.Dispose()
        Next
        _PlayerHosts.Clear()
      End If

      _Engine = Nothing
      _SubscribeRequest = Nothing
      _ResponseStream = Nothing

      If _GrpcCallbackChannel IsNot Nothing Then
        Await _GrpcCallbackChannel.ShutdownAsync
        _GrpcCallbackChannel = Nothing
      End If
      _GrpcCallbackClient = Nothing
      _Context = Nothing
    End Function

    ''' <summary>
    ''' Extract simple connectionstail for UI
    ''' </summary>
    ''' <returns></returns>
    Public Function GetConnectionDetails() As String
      If _SubscribeRequest Is Nothing Then
        Return My.Resources.GeneralResources.UnknownParenthesesText
      Else
        Return $"{_SubscribeRequest.DeviceName} ({_SubscribeRequest.ApplicationName} v{_SubscribeRequest.ApplicationVersion})"
      End If
    End Function

#End Region


  End Class


#End Region

End Namespace

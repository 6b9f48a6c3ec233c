' Stand-in for the SignalR 2 server's transport: negotiate, connect, start, send, poll, abort and
' ping over long polling, in the wire format of the SignalR client.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Infrastructure
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Owin
    Public Module OwinExtensions
        ''' <summary>Serves the hubs of the loaded assemblies under path.</summary>
        <Extension>
        Public Function MapSignalR(app As IAppBuilder, path As String, configuration As HubConfiguration) As IAppBuilder
            Dim prefix = path.Trim("/"c)
            ' The HubConfiguration is ignored here. SignalR applies its settings, such as
            ' EnableDetailedErrors and EnableJSONP, to the hubs it maps.
            Return app.Use(Function(context, requestPath)
                               If prefix <> "" Then
                                   If Not requestPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return Task.FromResult(False)
                                   requestPath = requestPath.Substring(prefix.Length).Trim("/"c)
                               End If
                               Return SignalRServer.ServeAsync(context, requestPath)
                           End Function)
        End Function
    End Module
End Namespace

Namespace Microsoft.AspNet.SignalR.Infrastructure
    ''' <summary>One client connection: its hubs, groups and the messages waiting for its poll.</summary>
    Friend Class ServerConnection
        Public Property Id As String
        Public Property HubNames As New List(Of String)
        Public ReadOnly Property Groups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Messages As New List(Of JToken)
        Public Property MessagesWaiting As New SemaphoreSlim(0)
        Public Property LastSeenUtc As DateTime = DateTime.UtcNow
        Public Property MessageId As Long
    End Class

    Friend Module SignalRServer
        Private ReadOnly _Connections As New Dictionary(Of String, ServerConnection)
        Private ReadOnly _Lock As New Object
        ''' <summary>
        ''' A poll is held for at most 10 seconds, although negotiate tells the client a
        ''' ConnectionTimeout of 110. By default, SignalR's own server holds a long poll for that
        ''' whole ConnectionTimeout.
        ''' </summary>
        Private ReadOnly _PollTimeout As TimeSpan = TimeSpan.FromSeconds(10)
        Private _DisconnectTimer As Timer

        Private ReadOnly Property Serializer As JsonSerializer
            Get
                Return DirectCast(GlobalHost.DependencyResolver.GetService(GetType(JsonSerializer)), JsonSerializer)
            End Get
        End Property

        Public Function FindConnection(connectionId As String) As ServerConnection
            SyncLock _Lock
                Dim connection As ServerConnection = Nothing
                _Connections.TryGetValue(If(connectionId, ""), connection)
                Return connection
            End SyncLock
        End Function

        ''' <summary>Queues a client method call for each connection of the hub that target picks.</summary>
        Public Sub Send(hubName As String, method As String, args As Object(), target As Func(Of ServerConnection, Boolean))
            Dim message = JObject.FromObject(New With {.H = hubName, .M = method, .A = args}, Serializer)
            SyncLock _Lock
                For Each connection In _Connections.Values
                    If connection.HubNames.Contains(hubName, StringComparer.OrdinalIgnoreCase) AndAlso target(connection) Then
                        connection.Messages.Add(message)
                        connection.MessagesWaiting.Release()
                    End If
                Next
            End SyncLock
        End Sub

        Public Async Function ServeAsync(context As HttpListenerContext, path As String) As Task(Of Boolean)
            Dim query = context.Request.QueryString
            Dim connection = FindConnection(query("connectionToken"))
            If connection IsNot Nothing Then connection.LastSeenUtc = DateTime.UtcNow
            Dim reply As Object
            Select Case path.ToLowerInvariant
                Case "negotiate"
                    Dim id = Guid.NewGuid.ToString
                    ' KeepAliveTimeout is always sent as null here, so the client runs no
                    ' keep-alive checks. SignalR's server sends a value derived from its KeepAlive
                    ' setting, which is on by default.
                    reply = New With {.Url = context.Request.Url.AbsolutePath.Substring(0, context.Request.Url.AbsolutePath.Length - "/negotiate".Length),
                        .ConnectionToken = id, .ConnectionId = id, .KeepAliveTimeout = CType(Nothing, Double?),
                        .DisconnectTimeout = GlobalHost.Configuration.DisconnectTimeout.TotalSeconds, .ConnectionTimeout = 110.0, .TryWebSockets = False,
                        .ProtocolVersion = query("clientProtocol"), .TransportConnectTimeout = 5.0, .LongPollDelay = 0.0}
                Case "connect", "reconnect"
                    ' Only the longPolling transport is accepted, and negotiate says TryWebSockets
                    ' False to match. The SignalR server also serves WebSockets, server-sent
                    ' events and forever frame.
                    If query("transport") <> "longPolling" Then Return WriteReply(context, 400, "Only long polling is served")
                    If connection Is Nothing Then connection = Await ConnectAsync(query("connectionToken"), query("connectionData"), path = "reconnect")
                    reply = New With {.C = connection.MessageId.ToString, .S = 1, .M = New JToken() {}}
                Case "start"
                    reply = New With {.Response = "started"}
                Case "ping"
                    reply = New With {.Response = "pong"}
                Case "poll"
                    If connection Is Nothing Then Return WriteReply(context, 400, "Unknown connection")
                    reply = Await PollAsync(connection)
                Case "send"
                    If connection Is Nothing Then Return WriteReply(context, 400, "Unknown connection")
                    Dim form As String
                    Using reader As New StreamReader(context.Request.InputStream, Text.Encoding.UTF8)
                        form = reader.ReadToEnd
                    End Using
                    Dim data = form.Split("&"c).Where(Function(p) p.StartsWith("data=")).Select(Function(p) Uri.UnescapeDataString(p.Substring(5).Replace("+", " "))).FirstOrDefault
                    reply = Await InvokeAsync(connection, JObject.Parse(data))
                Case "abort"
                    If connection IsNot Nothing Then Await DisconnectAsync(connection, True)
                    reply = New With {.Response = "aborted"}
                Case Else
                    Return False
            End Select
            Return WriteReply(context, 200, reply)
        End Function

        Private Function WriteReply(context As HttpListenerContext, status As Integer, body As Object) As Boolean
            Dim writer As New StringWriter
            Serializer.Serialize(writer, body)
            Dim bytes = Text.Encoding.UTF8.GetBytes(If(status = 200, writer.ToString, CStr(body)))
            context.Response.StatusCode = status
            context.Response.ContentType = If(status = 200, "application/json; charset=UTF-8", "text/plain")
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
            Return True
        End Function

        Private Async Function ConnectAsync(connectionToken As String, connectionData As String, reconnected As Boolean) As Task(Of ServerConnection)
            Dim connection As New ServerConnection With {.Id = connectionToken}
            For Each hub In JArray.Parse(If(connectionData, "[]"))
                connection.HubNames.Add(CStr(CType(hub, JObject).GetValue("name", StringComparison.OrdinalIgnoreCase)))
            Next
            SyncLock _Lock
                _Connections(connection.Id) = connection
                If _DisconnectTimer Is Nothing Then _DisconnectTimer = New Timer(AddressOf DropSilentConnections, Nothing, 5000, 5000)
            End SyncLock
            Await RaiseConnectionEventAsync(connection, Function(hub) If(reconnected, hub.OnReconnected, hub.OnConnected))
            Return connection
        End Function

        Private Async Function DisconnectAsync(connection As ServerConnection, stopCalled As Boolean) As Task
            SyncLock _Lock
                If Not _Connections.Remove(connection.Id) Then Return
            End SyncLock
            connection.MessagesWaiting.Release()
            Await RaiseConnectionEventAsync(connection, Function(hub) hub.OnDisconnected(stopCalled))
        End Function

        ''' <summary>Connections that have not polled within the disconnect timeout are dropped.</summary>
        Private Sub DropSilentConnections(state As Object)
            Dim silent As List(Of ServerConnection)
            SyncLock _Lock
                silent = _Connections.Values.Where(Function(c) DateTime.UtcNow - c.LastSeenUtc > GlobalHost.Configuration.DisconnectTimeout).ToList
            End SyncLock
            For Each connection In silent
                DisconnectAsync(connection, False).Wait()
            Next
        End Sub

        Private Async Function PollAsync(connection As ServerConnection) As Task(Of Object)
            Await connection.MessagesWaiting.WaitAsync(_PollTimeout)
            Dim messages As JToken()
            SyncLock _Lock
                messages = connection.Messages.ToArray
                connection.Messages.Clear()
                connection.MessageId += messages.Length
            End SyncLock
            connection.LastSeenUtc = DateTime.UtcNow
            Return New With {.C = connection.MessageId.ToString, .M = messages}
        End Function

        ''' <summary>Calls the hub method a client sent: {H: hub, M: method, A: arguments, I: call id}.</summary>
        Private Async Function InvokeAsync(connection As ServerConnection, data As JObject) As Task(Of Object)
            Dim callId = CStr(data("I"))
            Try
                Dim args = CType(data("A"), JArray)
                Dim result As Object = Nothing
                Dim state As New CallerStateTracker(TryCast(data("S"), JObject))
                Await RunHubAsync(connection, CStr(data("H")),
                    Async Function(hub)
                        Dim method = hub.GetType.GetMethods.FirstOrDefault(Function(m) String.Equals(m.Name, CStr(data("M")), StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters.Length = args.Count)
                        If method Is Nothing Then Throw New MissingMethodException(hub.GetType.Name, CStr(data("M")))
                        Dim values = method.GetParameters.Select(Function(p, i) args(i).ToObject(p.ParameterType, Serializer)).ToArray
                        result = method.Invoke(hub, values)
                        Dim running = TryCast(result, Task)
                        If running IsNot Nothing Then
                            Await running
                            result = running.GetType.GetProperty("Result")?.GetValue(running)
                        End If
                    End Function, state)
                If state.Changes.Count > 0 Then Return New With {.I = callId, .R = result, .S = state.Changes}
                Return New With {.I = callId, .R = result}
            Catch ex As Exception
                Dim inner = If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex)
                ' The exception's message always goes back to the client. SignalR sends it only
                ' when detailed errors are enabled, and otherwise replies with a generic error
                ' message.
                Return New With {.I = callId, .E = inner.Message}
            End Try
        End Function

        ''' <summary>Raises a connection event on each hub; a hub's failure is logged, not passed on.</summary>
        Private Async Function RaiseConnectionEventAsync(connection As ServerConnection, work As Func(Of Hub, Task)) As Task
            For Each hubName In connection.HubNames
                Try
                    Await RunHubAsync(connection, hubName, work)
                Catch ex As Exception
                    Diagnostics.Trace.WriteLine($"SignalR {hubName} connection event failed: {ex}")
                End Try
            Next
        End Function

        ''' <summary>Makes an instance of the named hub for the connection and runs work on it.</summary>
        Private Async Function RunHubAsync(connection As ServerConnection, hubName As String, work As Func(Of Hub, Task), Optional state As CallerStateTracker = Nothing) As Task
            Dim hubType = AppDomain.CurrentDomain.GetAssemblies.Where(Function(a) Not a.IsDynamic).
                SelectMany(Function(a)
                               Try
                                   Return a.GetTypes
                               Catch ex As ReflectionTypeLoadException
                                   Return ex.Types.Where(Function(t) t IsNot Nothing).ToArray
                               End Try
                           End Function).
                First(Function(t)
                          ' A type whose members need an assembly that is not here (WPF under Mono) is no hub.
                          Try
                              ' Hubs are matched by class name only. A HubName attribute on the
                              ' class is not consulted, as it is in SignalR.
                              Return String.Equals(t.Name, hubName, StringComparison.OrdinalIgnoreCase) AndAlso GetType(Hub).IsAssignableFrom(t) AndAlso Not t.IsAbstract
                          Catch ex As Exception
                              Return False
                          End Try
                      End Function)
            Using hub = CType(Activator.CreateInstance(hubType), Hub)
                hub.Context = New HubCallerContext(connection.Id)
                Dim context = Activator.CreateInstance(GetType(HubContext(Of )).MakeGenericType(GetHubClientType(hubType)), hubType.Name, connection.Id)
                If state IsNot Nothing Then context.GetType.GetProperty("State").SetValue(context, state)
                For Each p In hubType.GetProperties.Where(Function(x) x.Name = "Clients")
                    If p.PropertyType.IsInstanceOfType(context) Then p.SetValue(hub, context)
                Next
                hub.Groups = CType(context, IGroupManager)
                Await work(hub)
            End Using
        End Function

        ''' <summary>The T of the Hub(Of T) the hub derives from, else Object.</summary>
        Private Function GetHubClientType(hubType As Type) As Type
            Dim t = hubType
            While t IsNot Nothing
                If t.IsGenericType AndAlso t.GetGenericTypeDefinition Is GetType(Hub(Of )) Then Return t.GetGenericArguments()(0)
                t = t.BaseType
            End While
            Return GetType(Object)
        End Function
    End Module
End Namespace

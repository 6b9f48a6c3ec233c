' Stand-in for the Microsoft.AspNet.SignalR server: hubs, their contexts, groups and GlobalHost.
Imports System.Dynamic
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports Newtonsoft.Json

Namespace Microsoft.AspNet.SignalR
    Public Class HubConfiguration
    End Class

    Public Class DefaultDependencyResolver
        Private ReadOnly _Factories As New Dictionary(Of Type, Func(Of Object)) From {
            {GetType(JsonSerializer), Function() _DefaultSerializer}}
        Private Shared ReadOnly _DefaultSerializer As New JsonSerializer

        Public Function GetService(serviceType As Type) As Object
            Dim factory As Func(Of Object) = Nothing
            Return If(_Factories.TryGetValue(serviceType, factory), factory(), Nothing)
        End Function

        Public Sub Register(serviceType As Type, activator As Func(Of Object))
            _Factories(serviceType) = activator
        End Sub
    End Class

    Public Class HostConfiguration
        Public Property MaxIncomingWebSocketMessageSize As Integer? = 64 * 1024
        Public Property DisconnectTimeout As TimeSpan = TimeSpan.FromSeconds(30)
    End Class

    Public NotInheritable Class GlobalHost
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DependencyResolver As New DefaultDependencyResolver
        Public Shared ReadOnly Property Configuration As New HostConfiguration
        Public Shared ReadOnly Property ConnectionManager As New Infrastructure.ConnectionManager
    End Class

    Public Class HubCallerContext
        Public Sub New(connectionId As String)
            Me.ConnectionId = connectionId
        End Sub

        Public ReadOnly Property ConnectionId As String
    End Class

    Public Interface IGroupManager
        Function Add(connectionId As String, groupName As String) As Task
        Function Remove(connectionId As String, groupName As String) As Task
    End Interface

    ''' <summary>The clients of one hub; T is the interface of their methods, or Object.</summary>
    Public Interface IHubConnectionContext(Of T)
        ReadOnly Property All As T
        Function Group(groupName As String, ParamArray excludeConnectionIds() As String) As T
        Function Client(connectionId As String) As T
    End Interface

    Public Interface IHubCallerConnectionContext(Of T)
        Inherits IHubConnectionContext(Of T)
        ReadOnly Property Caller As T
        ReadOnly Property Others As T
        ''' <summary>The calling client's state (late bound): sent with each call, changes go back with its result.</summary>
        ReadOnly Property CallerState As Object
    End Interface

    Public Interface IHubContext(Of T)
        ReadOnly Property Clients As IHubConnectionContext(Of T)
        ReadOnly Property Groups As IGroupManager
    End Interface

    Public Interface IHubContext
        ReadOnly Property Clients As IHubConnectionContext(Of Object)
        ReadOnly Property Groups As IGroupManager
    End Interface

    ''' <summary>A hub: an instance serves one call (or connection event) of one client.</summary>
    Public MustInherit Class Hub
        Implements IDisposable

        Public Property Context As HubCallerContext
        Public Property Clients As IHubCallerConnectionContext(Of Object)
        Public Property Groups As IGroupManager

        Public Overridable Function OnConnected() As Task
            Return Task.CompletedTask
        End Function

        Public Overridable Function OnReconnected() As Task
            Return Task.CompletedTask
        End Function

        Public Overridable Function OnDisconnected(stopCalled As Boolean) As Task
            Return Task.CompletedTask
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Hub(Of T As Class)
        Inherits Hub

        Public Shadows Property Clients As IHubCallerConnectionContext(Of T)
    End Class
End Namespace

Namespace Microsoft.AspNet.SignalR.Infrastructure
    Public Class ConnectionManager
        Public Function GetHubContext(Of THub As Hub)() As IHubContext
            Return New HubContext(Of Object)(GetType(THub).Name, Nothing)
        End Function

        Public Function GetHubContext(Of THub As Hub, TClient As Class)() As IHubContext(Of TClient)
            Return New HubContext(Of TClient)(GetType(THub).Name, Nothing)
        End Function
    End Class

    ''' <summary>
    ''' The clients and groups of one hub, seen from one connection (callerId) or from outside.
    ''' </summary>
    Friend Class HubContext(Of T As Class)
        Implements IHubContext(Of T), IHubContext, IHubCallerConnectionContext(Of T), IGroupManager

        Private ReadOnly _HubName As String
        Private ReadOnly _CallerId As String

        Public Property State As New CallerStateTracker

        Public ReadOnly Property CallerState As Object Implements IHubCallerConnectionContext(Of T).CallerState
            Get
                Return State
            End Get
        End Property

        Public Sub New(hubName As String, callerId As String)
            _HubName = hubName
            _CallerId = callerId
        End Sub

        Private Function Proxy(selectTargets As Func(Of ServerConnection, Boolean)) As T
            Dim send = Sub(method As String, args As Object()) SignalRServer.Send(_HubName, method, args, selectTargets)
            If GetType(T).IsInterface Then Return CType(New InterfaceClientProxy(GetType(T), send).GetTransparentProxy, T)
            Return CType(CObj(New DynamicClientProxy(send)), T)
        End Function

        Public ReadOnly Property All As T Implements IHubConnectionContext(Of T).All
            Get
                Return Proxy(Function(c) True)
            End Get
        End Property

        Public ReadOnly Property Caller As T Implements IHubCallerConnectionContext(Of T).Caller
            Get
                Return Client(_CallerId)
            End Get
        End Property

        Public ReadOnly Property Others As T Implements IHubCallerConnectionContext(Of T).Others
            Get
                Return Proxy(Function(c) c.Id <> _CallerId)
            End Get
        End Property

        Public Function Group(groupName As String, ParamArray excludeConnectionIds() As String) As T Implements IHubConnectionContext(Of T).Group
            Dim key = _HubName & "." & groupName
            Return Proxy(Function(c) c.Groups.Contains(key) AndAlso Not excludeConnectionIds.Contains(c.Id))
        End Function

        Public Function Client(connectionId As String) As T Implements IHubConnectionContext(Of T).Client
            Return Proxy(Function(c) c.Id = connectionId)
        End Function

        Public Function Add(connectionId As String, groupName As String) As Task Implements IGroupManager.Add
            SignalRServer.FindConnection(connectionId)?.Groups.Add(_HubName & "." & groupName)
            Return Task.CompletedTask
        End Function

        Public Function Remove(connectionId As String, groupName As String) As Task Implements IGroupManager.Remove
            SignalRServer.FindConnection(connectionId)?.Groups.Remove(_HubName & "." & groupName)
            Return Task.CompletedTask
        End Function

        Private ReadOnly Property ClientsOfT As IHubConnectionContext(Of T) Implements IHubContext(Of T).Clients
            Get
                Return Me
            End Get
        End Property

        Private ReadOnly Property ClientsOfObject As IHubConnectionContext(Of Object) Implements IHubContext.Clients
            Get
                Return CType(CObj(Me), IHubConnectionContext(Of Object))
            End Get
        End Property

        Private ReadOnly Property Groups As IGroupManager Implements IHubContext(Of T).Groups, IHubContext.Groups
            Get
                Return Me
            End Get
        End Property
    End Class

    ''' <summary>A caller's state: the values the client sent, and those the hub changed.</summary>
    Public Class CallerStateTracker
        Inherits DynamicObject

        Private ReadOnly _Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Changes As New Dictionary(Of String, Object)

        Public Sub New(Optional sent As Newtonsoft.Json.Linq.JObject = Nothing)
            If sent Is Nothing Then Return
            For Each p In sent.Properties
                Dim value = TryCast(p.Value, Newtonsoft.Json.Linq.JValue)
                _Values(p.Name) = If(value IsNot Nothing, value.Value, CObj(p.Value))
            Next
        End Sub

        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            result = Nothing
            _Values.TryGetValue(binder.Name, result)
            Return True
        End Function

        Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
            _Values(binder.Name) = value
            Changes(binder.Name) = value
            Return True
        End Function
    End Class

    ''' <summary>Calls of an interface's methods become client calls.</summary>
    Friend Class InterfaceClientProxy
        Inherits RealProxy

        Private ReadOnly _Send As Action(Of String, Object())

        Public Sub New(clientInterface As Type, send As Action(Of String, Object()))
            MyBase.New(clientInterface)
            _Send = send
        End Sub

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            Dim methodCall = CType(msg, IMethodCallMessage)
            _Send(methodCall.MethodName, methodCall.Args)
            Dim returnsTask = GetType(Task).IsAssignableFrom(CType(methodCall.MethodBase, System.Reflection.MethodInfo).ReturnType)
            Return New ReturnMessage(If(returnsTask, Task.CompletedTask, Nothing), Nothing, 0, methodCall.LogicalCallContext, methodCall)
        End Function
    End Class

    ''' <summary>Late-bound calls become client calls.</summary>
    Friend Class DynamicClientProxy
        Inherits DynamicObject

        Private ReadOnly _Send As Action(Of String, Object())

        Public Sub New(send As Action(Of String, Object()))
            _Send = send
        End Sub

        Public Overrides Function TryInvokeMember(binder As InvokeMemberBinder, args() As Object, ByRef result As Object) As Boolean
            _Send(binder.Name, args)
            result = Task.CompletedTask
            Return True
        End Function
    End Class
End Namespace

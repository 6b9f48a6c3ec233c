Imports Microsoft.AspNet.SignalR.Client

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR
    ''' <summary>A SignalR connection to a hub of another playout program, known by its server address.</summary>
    Public MustInherit Class RemoteClientConnectionBase
        Private _Connection As HubConnection
        Protected Property HubProxy As IHubProxy

        ''' <summary>The computer as the settings name it: a host, "host:port", or "host/profile".</summary>
        Public Property ServerAddress As String = ""

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _Connection IsNot Nothing AndAlso _Connection.State = ConnectionState.Connected
            End Get
        End Property

        ''' <summary>Connects to the hub at the server's URL, with the handlers RegisterCallbacks sets; False when it can't be reached.</summary>
        Protected Async Function ConnectAsync(serverAddress As String, serviceUrl As String, hubName As String) As Task(Of Boolean)
            Await DisconnectAsync()
            Me.ServerAddress = serverAddress
            Dim connection As New HubConnection(serviceUrl, useDefaultUrl:=False)
            HubProxy = connection.CreateHubProxy(hubName)
            RegisterCallbacks(HubProxy)
            _Connection = connection
            Try
                Await connection.Start()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Protected Overridable Sub RegisterCallbacks(proxy As IHubProxy)
        End Sub

        Public Function DisconnectAsync() As Task
            Dim connection = _Connection
            _Connection = Nothing
            If connection IsNot Nothing Then
                connection.Stop()
                connection.Dispose()
            End If
            Return Task.CompletedTask
        End Function
    End Class
End Namespace

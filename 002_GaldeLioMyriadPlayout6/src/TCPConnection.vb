' Keeps one client TCP connection to a server, reconnects after drops, and turns the received byte
' stream into separate text messages that are raised as events. StartConnectionAsync runs a loop
' that alternates two steps: DoConnectAsync retries until connected, and DoNetworkLoopAsync reads
' until the socket ends. Each read is decoded and fed to AddToNetworkBuffer, which splits the text
' on MessageTerminator, or on an XML closing tag for the configured prefixes. StopConnection
' cancels the loop's token and then calls CloseNetConnection. Every teardown path uses
' CloseNetConnection to detach and dispose the TcpClient, clear the buffer and set Status to
' Disconnected. The send methods write to the same client's stream and refuse to send unless
' Status is Connected.
Imports System.Threading
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Net
Imports System.Net.NetworkInformation
Imports GaldeLio.Common6
Imports GaldeLio.Localisation

<NotLocalizable>
Public Class TCPConnection
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Member properties"
    ''' <summary>
    ''' Raises PropertyChanged synchronously on the calling thread. For changes made by the read
    ''' loop, that is whatever thread resumes its awaits.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Events"
    Public Event Connecting(sender As TCPConnection, e As EventArgs)
    Public Event Connected(sender As TCPConnection, e As EventArgs)
    Public Event ServerInformationRecieved(sender As TCPConnection, e As EventArgs)
    Public Event Disconnecting(sender As TCPConnection, e As EventArgs)
    Public Event Disconnected(sender As TCPConnection, e As EventArgs)
    ''' <summary>
    ''' Carries each decoded read before it is buffered, so one event may hold part of a message or
    ''' several messages. MessageReceived carries only whole messages after splitting.
    ''' </summary>
    Public Event RawNetworkMessage(ByVal sender As Object, ByVal e As TCPConnection.MessageEventArgs)
    ''' <summary>
    ''' Gets the exact bytes of each read, before any decoding.
    ''' </summary>
    Public Event RawBytesRecieved(sender As TCPConnection, e As BytesReceivedEventArgs)
    Public Event MessageReceived(ByVal sender As Object, ByVal e As TCPConnection.MessageEventArgs)
    ''' <summary>
    ''' Carries the text as it was sent, with the terminator already appended when
    ''' AppendMessageTerminatorToSentMessages is set.
    ''' </summary>
    Public Event MessageSent(ByVal sender As Object, ByVal e As TCPConnection.MessageEventArgs)
#End Region

#Region "Properties"

    Private _ServerInformation As String
    Property ServerInformation As String
        Get
            Return _ServerInformation
        End Get
        Protected Set(value As String)
            ' The Nothing check lets the first assignment through even when the value is also
            ' Nothing. After that, only a real change raises PropertyChanged.
            If _ServerInformation Is Nothing OrElse Not _ServerInformation.Equals(value) Then
                _ServerInformation = value
                NotifyPropertyChanged(NameOf(ServerInformation))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gets the IP address of the connected server (if available)
    ''' </summary>
    ReadOnly Property ServerName As String
        Get
            ' Returns "" in three cases: there is no client, the OS connection table doesn't show
            ' this socket as established, or reading RemoteEndPoint throws, for example on a
            ' disposed socket.
            If _TcpClient Is Nothing Then
                Return ""
            End If
            Dim s = _TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Return DirectCast(s.RemoteEndPoint, IPEndPoint).Address.ToString()
                Catch ex As Exception
                    Return ""
                End Try
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gets the remote port number of the connected server (if available)
    ''' </summary>
    ReadOnly Property ServerRemotePort As Integer
        Get
            ' Uses the same checks as ServerName, with 0 meaning no live connection.
            If _TcpClient Is Nothing Then
                Return 0
            End If
            Dim s = _TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Return DirectCast(s.RemoteEndPoint, IPEndPoint).Port
                Catch ex As Exception
                    Return 0
                End Try
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gets the EndPoint address/port of the connected server (if available)
    ''' </summary>
    ReadOnly Property ServerIpAddress As System.Net.IPAddress
        Get
            ' Uses the same checks as ServerName, returning Nothing when there is no live
            ' connection.
            If _TcpClient Is Nothing Then
                Return Nothing
            End If
            Dim s = _TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Return DirectCast(s.RemoteEndPoint, IPEndPoint).Address
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Holds the target of the last StartConnectionAsync call. DoConnectAsync connects to these
    ''' values, and StartConnectionAsync compares against them to skip reconnecting to the same
    ''' place.
    ''' </summary>
    Private _RemoteComputerAddress As String = ""
    Private _RemoteComputerPort As Integer
    ''' <summary>
    ''' The End of Message Indicator is sent from the server at the end of each message
    ''' </summary>
    Private Const DEFAULT_MESSAGETERMINATOR As String = vbNullChar
    ''' <summary>
    ''' Splits incoming text into messages and is appended to outgoing ones. If it is Nothing or "",
    ''' AddToNetworkBuffer passes the whole buffer on as a single message on each arrival.
    ''' </summary>
    Private _MessageTerminator As String = DEFAULT_MESSAGETERMINATOR
    Property MessageTerminator As String
        Get
            Return _MessageTerminator
        End Get
        Set(value As String)
            If _MessageTerminator Is Nothing OrElse Not _MessageTerminator.Equals(value) Then
                _MessageTerminator = value
                NotifyPropertyChanged(NameOf(MessageTerminator))
            End If
        End Set
    End Property

    Private _AppendMessageTerminatorToSentMessages As Boolean = True
    Property AppendMessageTerminatorToSentMessages As Boolean
        Get
            Return _AppendMessageTerminatorToSentMessages
        End Get
        Set(value As Boolean)
            If Not _AppendMessageTerminatorToSentMessages.Equals(value) Then
                _AppendMessageTerminatorToSentMessages = value
                NotifyPropertyChanged(NameOf(AppendMessageTerminatorToSentMessages))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Callers edit this live list directly. A buffered message that starts with one of these
    ''' prefixes ends at its XML closing tag plus the terminator, rather than at the first
    ''' terminator.
    ''' </summary>
    Private _SpecialHandlingXMLPrefixes As New Generic.List(Of String)
    ReadOnly Property SpecialHandlingXMLPrefixes As Generic.List(Of String)
        Get
            Return _SpecialHandlingXMLPrefixes
        End Get
    End Property

    Private _StripLineFeeds As Boolean = True
    ''' <summary>
    ''' If true, line feeds are stripped from network messages
    ''' </summary>
    Property StripLineFeeds As Boolean
        Get
            Return _StripLineFeeds
        End Get
        Set(value As Boolean)
            If Not _StripLineFeeds.Equals(value) Then
                _StripLineFeeds = value
                ' Removes every LF from the whole buffer on each arrival but keeps CR. So with
                ' CRLF-ended lines and a terminator of vbCr, each line still splits cleanly.
                NotifyPropertyChanged(NameOf(StripLineFeeds))
            End If
        End Set
    End Property
    <ObsoleteAttribute("Use LogAllMessagesToDebugFile instead", True)>
    Property DebugMode As DebugMode = Nothing
    Property LogAllMessagesToDebugFile As Boolean = False

    ''' <summary>
    ''' Applied only when DoConnectAsync creates a new TcpClient, so a change takes effect on the
    ''' next connection.
    ''' </summary>
    Property ReceiveBufferSize As Integer = 8192
    ''' <summary>
    ''' Size of each read when the socket reports no bytes already waiting.
    ''' </summary>
    Property ReadBufferSize As Integer = 8192

#End Region

#Region "Constructors"
    <ObsoleteAttribute("Use LogAllMessagesToDebugFile overload instead", True)>
    Sub New(ByRef debug As DebugMode)
        Me.DebugMode = debug
    End Sub
    Sub New(logAllMessagesToDebugFile As Boolean)
        Me.LogAllMessagesToDebugFile = logAllMessagesToDebugFile
    End Sub
    Sub New(logAllMessagesToDebugFile As Boolean, encodingMethod As Text.Encoding)
        Me.LogAllMessagesToDebugFile = logAllMessagesToDebugFile
        ' A Nothing encoding leaves the encoder and decoder unset, so sending and receiving fall
        ' back to Encoding.Default directly.
        If encodingMethod IsNot Nothing Then Me.Encoding = encodingMethod
    End Sub
#End Region

#Region "Status Events"
    ''' <summary>
    ''' Order matters: code elsewhere tests &gt;= Connected and &lt; Connected, so Connected must
    ''' stay the highest value or those checks must change.
    ''' </summary>
    Enum StatusEnum
        Disconnected
        Connecting
        Connected
    End Enum

    Event StatusChanged(sender As TCPConnection, e As EventArgs)
    Private _Status As StatusEnum
    Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Protected Set(value As StatusEnum)
            ' Only a real change raises anything: PropertyChanged first, then StatusChanged with
            ' Nothing as its EventArgs. Setting Disconnected twice raises nothing the second time.
            If Not _Status.Equals(value) Then
                _Status = value
                NotifyPropertyChanged(NameOf(Status))
                RaiseEvent StatusChanged(Me, Nothing)
            End If
        End Set
    End Property
#End Region

#Region "Start/Stop Connection Background Work"

    ''' <summary>
    ''' Used to indicate that the work should be gracefully stopped
    ''' </summary>
    Private _CancelationTokenSource As System.Threading.CancellationTokenSource


    ''' <summary>
    ''' Replaced by DoConnectAsync and cleared by CloseNetConnection. Code across the class treats
    ''' Nothing as not connected.
    ''' </summary>
    Private _TcpClient As System.Net.Sockets.TcpClient

    ''' <summary>
    ''' Holds text received but not yet ended by a terminator. AddToNetworkBuffer appends to it and
    ''' removes each complete message, and it is cleared on connect and on close.
    ''' </summary>
    Private _NetworkBuffer As String = ""

    ''' <summary>
    ''' Re-entrancy flag. Handlers of StatusChanged or Disconnected raised inside CloseNetConnection
    ''' may call StopConnection, and this flag makes that nested close return at once.
    ''' </summary>
    Private _CloseInProgress As Boolean

    ''' <summary>
    ''' Raised by DoConnectAsync only for failures it does not retry, after the connection has
    ''' already been closed.
    ''' </summary>
    Event ConnectionException As Action(Of TCPConnection, Exception)

    ''' <summary>
    ''' Check that the socket is connected
    ''' </summary>
    ''' <returns></returns>
    Friend Function CheckSocketConnected() As Boolean
        ' Looks up the socket in the operating system's table of active TCP connections, matching
        ' both local and remote endpoint. A peer that has closed or reset therefore shows as not
        ' established even while the TcpClient object still exists.
        Const logLevel As DebugMode = DebugMode.Trace
        EnterMethod2(logLevel)
        If _TcpClient Is Nothing Then
            ExitMethod2(logLevel, "No TCPClient")
            Return False
        End If
        Try
            'use this technique
            Dim tcpConnInfoArray = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().
                Where(Function(x) x.LocalEndPoint.Equals(_TcpClient.Client.LocalEndPoint) AndAlso x.RemoteEndPoint.Equals(_TcpClient.Client.RemoteEndPoint)).ToArray()

            If tcpConnInfoArray IsNot Nothing AndAlso tcpConnInfoArray.Length > 0 Then

                Dim stateOfConnection = tcpConnInfoArray.First().State
                ' Only Established counts. Closing states such as CloseWait or TimeWait return
                ' False.
                If stateOfConnection = TcpState.Established Then
                    ExitMethod2(logLevel, "Connection Established")
                    Return True
                Else
                    ExitMethod2(logLevel, "Connection not established")
                    Return False
                End If
            Else
                ExitMethod2(logLevel, "Could not find connection")
                Return False
            End If
        Catch ex As Exception
            ' Reading endpoints on a closed or disposed socket throws, so this also covers a
            ' client closed between the Nothing check and the query.
            ReportError(Nothing, "querying the connection list ", ex, True, False)
            ExitMethod2(logLevel, "exception querying connection list")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stops the BackgroundWorker and waits for it to stop.  Will raise the DisConnecting and Disconnected events.
    '''     The Status enumeration can then be checked
    ''' </summary>
    ''' <remarks></remarks>
    Sub StopConnection()
        ' The order is deliberate. Disconnecting is raised first, then the token is cancelled so
        ' the loops see the request before the socket goes away, then the socket is closed.
        ' Because DoNetworkLoopAsync checks the token before closing, it leaves the close to this
        ' method.
        Const logLevel As DebugMode = DebugMode.Trace
        EnterMethod2(logLevel)
        Dim extraDebug As New Dictionary(Of String, String)
        extraDebug.Add("status", ToInvariantString(_Status))
        Try
            ' Each step has its own Try, so a throwing event handler cannot stop the teardown.
            RaiseEvent Disconnecting(Me, Nothing)
        Catch ex As Exception
        End Try
        Try
            ' The ?. covers the case where no connection was ever started. Cancel(False) runs
            ' every registered callback before any error surfaces.
            _CancelationTokenSource?.Cancel(False)
        Catch ex As Exception
        End Try
        Try
            CloseNetConnection()
        Catch ex As Exception
        End Try
        ExitMethod2(logLevel)
    End Sub
    ''' <summary>
    ''' Handles the closing of the _TcpClient, resetting the _networkBuffer and _serverResponseAvailable
    ''' </summary>
    ''' <remarks>Should only ever be executed by the Network thread</remarks>
    Private Sub CloseNetConnection()
        Const logLevel As DebugMode = DebugMode.Trace
        EnterMethod2(logLevel)
        ' A nested or repeated close returns here while the first close is still running.
        If _CloseInProgress Then
            ExitMethod2(logLevel, "Already closing")
            Exit Sub
        End If
        _CloseInProgress = True
        Try
            ' Captured before Status changes, so Disconnected is raised only for a connection that
            ' reached Connected. A close during Connecting just sets Status.
            Dim wasConnected = _Status >= StatusEnum.Connected
            If _TcpClient IsNot Nothing Then
                ' The field is cleared before the socket is shut down, so loops testing _TcpClient
                ' Is Nothing stop and a second close finds nothing to release.
                Dim closing = _TcpClient
                If closing Is _TcpClient Then _TcpClient = Nothing
                Try
                    ' Shutdown, Close and Dispose are wrapped separately, so a failure in one
                    ' still lets the others run; for example, Shutdown throws on an unconnected
                    ' socket.
                    closing.Client.Shutdown(SocketShutdown.Both)
                Catch ex As Exception
                End Try
                Try
                    closing.Close()
                Catch ex As Exception
                End Try
                Try
                    closing.Dispose()
                Catch ex As Exception
                End Try
            End If
            ' Clearing here drops any partial message, so text from two different connections is
            ' never joined.
            _NetworkBuffer = ""
            ServerInformation = ""

            Status = StatusEnum.Disconnected
            If wasConnected Then
                Try
                    RaiseEvent Disconnected(Me, Nothing)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        Finally
            ' Resets the flag even if a handler throws, so later closes are not blocked.
            _CloseInProgress = False
        End Try
        ExitMethod2(logLevel)
    End Sub

    ''' <summary>
    ''' This is an Async Sub, so the caller gets control back at the first Await and cannot observe
    ''' completion. Outcomes show only through Status, events and ReportError. A blank address or a
    ''' port of 0 is ignored.
    ''' </summary>
    Async Sub StartConnectionAsync(computerAddress As String, computerPort As Integer, silentMode As Boolean)
        Const logLevel As DebugMode = DebugMode.Trace
        EnterMethod2(logLevel, $"computerAddress:{computerAddress},computerPort:{computerPort}")
        Dim extraDebug As New Dictionary(Of String, String)
        extraDebug.Add("computerAddress", computerAddress)
        extraDebug.Add("computerPort", ToInvariantString(computerPort))
        If computerAddress = "" Or computerPort = 0 Then
            ExitMethod2(logLevel, "No address/port")
            Exit Sub
        End If
        'Check if we are already connected to the correct place
        If _TcpClient IsNot Nothing Then
            Dim myClient = _TcpClient ' in case it gets set to nothing by another thread
            ' Same target with an established socket and Connected status means there is nothing
            ' to do. Every other case goes through StopConnection first, including a different
            ' target or a dead socket at the same target.
            If computerAddress = _RemoteComputerAddress And computerPort = _RemoteComputerPort Then
                If CheckSocketConnected() AndAlso _Status = StatusEnum.Connected Then
                    'Already connected, go back
                    ExitMethod2(logLevel, "Already connecting/connected")
                    Exit Sub
                End If
            End If
            'If not connected, or the connection description differs, do a stop/start
            StopConnection()
        End If
        _RemoteComputerAddress = computerAddress
        _RemoteComputerPort = computerPort
        Dim wasConnectedAtLeastOnce = False
        ' Each start gets a new token source; StopConnection cancels only the latest one, and
        ' this loop keeps its own, so a stopped loop ends rather than reading a newer connection.
        Dim cancelationTokenSource As New CancellationTokenSource()
        _CancelationTokenSource = cancelationTokenSource
        ' Each pass connects and then reads until the read loop ends. After a server drop, Loop
        ' Until sends control back to DoConnectAsync unless this loop's token was cancelled. A
        ' connect failure that DoConnectAsync does not retry ends the method.
        Do
            If Await DoConnectAsync(cancelationTokenSource.Token, silentMode) Then
                wasConnectedAtLeastOnce = True
            Else
                ExitMethod2(logLevel, "Failed to connect, Result:False")
                Exit Sub
            End If

            Await DoNetworkLoopAsync(cancelationTokenSource.Token)
        Loop Until cancelationTokenSource.IsCancellationRequested

        ' Identity check: if a newer StartConnectionAsync has replaced the token source, this
        ' older loop must not close the connection that now belongs to the newer one.
        If _Status >= StatusEnum.Connected AndAlso cancelationTokenSource Is _CancelationTokenSource Then
            CloseNetConnection()
        End If
        ExitMethod2(logLevel, $"Was connected at least once, Result:{wasConnectedAtLeastOnce}")
    End Sub


    ''' <summary>
    ''' Blocking, repeatedly tries to connect to the server until succesful or terminated.  Events raised.
    ''' </summary>
    ''' <remarks>
    ''' Requires the _TcpClient to exist
    ''' </remarks>
    ''' <returns>True if connection is successful</returns>
    Private Async Function DoConnectAsync(ct As Threading.CancellationToken, silentMode As Boolean) As Task(Of Boolean)
        Const logLevel As DebugMode = DebugMode.Trace
        EnterMethod2(logLevel)
        ' When a live socket already exists, the current client and buffer are kept.
        If CheckSocketConnected() Then
            If Status <> StatusEnum.Connected Then Status = StatusEnum.Connected
            ExitMethod2(logLevel, "Already Connected")
            Return True
        End If
        _NetworkBuffer = "" 'Reset the buffer
        _TcpClient?.Close()
        ' Any old client was closed just above. NoDelay turns off Nagle batching, so short
        ' messages go out at once.
        _TcpClient = New TcpClient(AddressFamily.InterNetwork) With {.ReceiveBufferSize = Me.ReceiveBufferSize, .NoDelay = True}

        Status = StatusEnum.Connecting

        Dim try_again = True
        ' Runs while a client exists, Status is below Connected and no cancellation is requested.
        ' Continue Do re-tests this condition, so retried errors stop once StopConnection cancels
        ' or clears the client.
        Do While Not ((_TcpClient Is Nothing OrElse _Status >= StatusEnum.Connected) Or ct.IsCancellationRequested)
            RaiseEvent Connecting(Me, Nothing)
            ' The first pass connects at once and later passes wait 750 ms. A refused port is
            ' therefore retried about every 0.75 s plus the attempt time, until it accepts or the
            ' token is cancelled.
            If try_again Then
                try_again = False 'allows us to connect first time
            Else
                Await Task.Delay(750)
            End If
            Try
                If _TcpClient Is Nothing Then
                    ___BRDebug.Append("TcpClient is nothing, exiting loop")
                    Exit Do
                End If

                ___BRDebug.Append($"Connecting to {_RemoteComputerAddress}:{_RemoteComputerPort}")

                ' The token is not passed to ConnectAsync, so cancellation is seen only after an
                ' in-flight attempt finishes.
                Await _TcpClient.ConnectAsync(_RemoteComputerAddress, _RemoteComputerPort)

                ___BRDebug.Append("TcpClient.ConnectAsync request has completed")

                Status = StatusEnum.Connected

                RaiseEvent Connected(Me, Nothing)

            Catch socketException As SocketException
                ' The codes listed here are retried while the loop condition holds. Any other
                ' socket error closes the connection, raises ConnectionException, is reported, and
                ' returns False.
                Select Case socketException.NativeErrorCode
                    Case 10061 'Target machine actively refused connection, i.e machine found but not port

                        Continue Do
                    Case 10053, 10054, 10060 'Software caused connection abort / connection reset / timed out
                        Continue Do
                    Case 11001, 11002, 11004 'host or address not found
                        Continue Do
                End Select
                ___BRDebug.Append("Failed to connect (socketException) " & socketException.NativeErrorCode.ToString)
                CloseNetConnection()
                RaiseEvent ConnectionException(Me, socketException)
                ReportError(Nothing, String.Format(My.Resources.GeneralResources.ConnectingToTcpSocketOn01Error2Text, _RemoteComputerAddress, _RemoteComputerPort, socketException.NativeErrorCode), socketException, silentMode)
                ExitMethod2(logLevel, "Failed with Socket Exception")
                Return False
            Catch exception As Exception
                ___BRDebug.Append("Failed to connect (generalException) " & exception.ToString)
                CloseNetConnection()
                RaiseEvent ConnectionException(Me, exception)
                ReportError(Nothing, String.Format(My.Resources.GeneralResources.GeneralExceptionConnectingTo01Text, _RemoteComputerAddress, _RemoteComputerPort), exception, silentMode)
                ExitMethod2(logLevel, "Failed with General Exception")
                Return False
            End Try
        Loop

        ExitMethod2(logLevel, "Status: " & _Status)
        ' False when the loop ended through cancellation or a cleared client before reaching
        ' Connected.
        Return _Status >= StatusEnum.Connected
    End Function

    ''' <summary>
    ''' Async function which continues asynchronously until disconnection or cancellation
    ''' </summary>
    ''' <param name="ct">The CancellationToken which sends a cancellation request</param>
    ''' <returns>Whether the loop was successful</returns>
    Private Async Function DoNetworkLoopAsync(ct As System.Threading.CancellationToken) As Task(Of Boolean)
        Const logLevel As DebugMode = DebugMode.Trace
        EnterMethod2(logLevel)

        ' The stream is fetched once and reused for every read on this connection.
        Dim myByteStream As System.Net.Sockets.NetworkStream = Nothing
        Dim myBuffer() As Byte
        If _TcpClient Is Nothing Then
            ExitMethod2(logLevel, "No TCPClient")
            Return False
        End If
        If CheckSocketConnected() = False Then
            ExitMethod2(logLevel, "CheckSocketConnected returned false")
            Return False
        End If
        Try
            myByteStream = _TcpClient.GetStream
            If myByteStream Is Nothing Then
                ExitMethod2(logLevel, "Couldn't get stream")
                Return False
            End If
        Catch generalException As Exception
            Dim logString = "Failed to get the network data stream (generalException) " & generalException.ToString
            ___BRDebug.Append(logString) 'Prefix required as actual log occurs on different thread so that stream is not blocked
            CloseNetConnection()
            ReportError(Nothing, String.Format(My.Resources.GeneralResources.GeneralExceptionWhileReadingStreamForConnectionTo01Text, _RemoteComputerAddress, _RemoteComputerPort), generalException, True)
            ExitMethod2(logLevel, "General exception getting stream")
            Return False
        End Try

        ' Keep reading the steam while the server is sending data
        Do While Not ct.IsCancellationRequested AndAlso _TcpClient IsNot Nothing AndAlso
                _Status >= StatusEnum.Connected
            Try
                ' Reads what is already waiting, or ReadBufferSize when nothing is. With 300 bytes
                ' available the buffer is 300 bytes; with 0 available it is 8192 and ReadAsync
                ' waits for data.
                Dim readBytes As Integer = ReadBufferSize

                If _TcpClient.Available > 0 Then readBytes = _TcpClient.Available

                ReDim myBuffer(readBytes - 1)
                Dim read As Integer = Await myByteStream.ReadAsync(myBuffer, 0, readBytes, ct)

                If read > 0 Then 'There was something on the stream
                    Dim rawBytes As Byte() = myBuffer.Take(read).ToArray
                    RaiseEvent RawBytesRecieved(Me, New BytesReceivedEventArgs With {.Bytes = rawBytes})
                    Dim rawString As String
                    ' The decoder keeps state between calls, so a multi-byte character split
                    ' across two reads is completed on the next read. Without a decoder, each read
                    ' is decoded on its own with Encoding.Default.
                    If _Decoder IsNot Nothing Then
                        Dim rawChars(_Decoder.GetCharCount(rawBytes, 0, rawBytes.Length) - 1) As Char
                        _Decoder.GetChars(rawBytes, 0, rawBytes.Length, rawChars, 0)
                        rawString = New String(rawChars)
                    Else
                        rawString = Text.Encoding.Default.GetString(rawBytes)
                    End If
                    RaiseEvent RawNetworkMessage(Me, New MessageEventArgs(rawString))

                    AddToNetworkBuffer(rawString)
                Else ' read 0, server terminated connection
                    ___BRDebug.Append("Read zero bytes from network stream - server terminated connection?")
                    If Not ct.IsCancellationRequested Then CloseNetConnection()
                    Exit Do
                End If
            Catch ode As ObjectDisposedException
                _NetworkBuffer = ""
                ExitMethod2(logLevel, "ObjectDisposed exception (client termination?)")
                Return True
            Catch socketException As SocketException
                Dim logString = "Failed to read data from stream (socketException) " & socketException.NativeErrorCode.ToString
                ___BRDebug.Append(logString) 'Prefix required as actual log occurs on different thread so that stream is not blocked
                If Not ct.IsCancellationRequested Then CloseNetConnection()
                ' The listed codes close without a report. Any other code is also reported, in
                ' silent mode.
                Select Case socketException.NativeErrorCode
                    Case 10053, 10054, 10060, 10061 'Connection time-out/Software caused connection abort
                    Case 11001, 11002, 11004 'host or address not found
                    Case Else
                        ReportError(Nothing, String.Format(My.Resources.GeneralResources.WhileTcpSocketWasConnectedTo01Error2Text, _RemoteComputerAddress, _RemoteComputerPort, socketException.NativeErrorCode), socketException, True)
                End Select
                ExitMethod2(logLevel, $"Socket Exception {socketException.NativeErrorCode}")
                Return False
            Catch generalException As Exception
                Dim logString = "Failed to read data from stream (generalException) " & generalException.ToString
                ___BRDebug.Append(logString) 'Prefix required as actual log occurs on different thread so that stream is not blocked
                If Not ct.IsCancellationRequested Then CloseNetConnection()
                ReportError(Nothing, String.Format(My.Resources.GeneralResources.GeneralExceptionWhileConnectedTo01Text, _RemoteComputerAddress, _RemoteComputerPort), generalException, True)
                ExitMethod2(logLevel, "General exception")
                Return False
            End Try
        Loop
        ExitMethod2(logLevel, $"Success, Status:{_Status}")
        Return True
    End Function

    ''' <summary>
    ''' Adds the message to the network buffer, and cleans it up and raises an event to handle any messages which are now complete
    ''' </summary>
    ''' <param name="newMessage"></param>
    ''' <remarks></remarks>
    Private Sub AddToNetworkBuffer(newMessage As String)
        ' CR and LF are escaped so each arrival stays on one log line.
        If LogAllMessagesToDebugFile Then
            Dim logString = "TCPConnection:DataArrival: " & newMessage.Replace(vbCr, "\r").Replace(vbLf, "\n")
            ___BRDebug.Append(logString) 'Prefix required as actual log occurs on different thread so that stream is not blocked
        End If
        _NetworkBuffer &= newMessage
        If StripLineFeeds Then _NetworkBuffer = _NetworkBuffer.Replace(vbLf, "")
        'Process any messages that are now complete
        Do Until _NetworkBuffer = ""
            'Take the part to the right of the first end of message indicator out of the buffer, leaving the left for processing
            'EndOfMessageIndicator SHOULD be a full string not incorporating any special handling, and if special handling is discovered prior to the EOM
            ' Then SpecialHandling is used as the EOM
            Dim useIndicator As String = _MessageTerminator
            Dim specialHandling = False
            If Me.SpecialHandlingXMLPrefixes.Count > 0 Then
                For Each prefix In Me.SpecialHandlingXMLPrefixes
                    ' Worked example: with prefix "X," and buffer "X,<msg id=1>hi</msg>" followed
                    ' by the terminator, suppose firstDelimiter comes back as 2. The remainder is
                    ' "<msg id=1>hi</msg>", with its first space at 5 and first '>' at 10
                    ' (1-based). That gives element name "msg", and the indicator becomes "</msg>"
                    ' plus the terminator.
                    If _NetworkBuffer.StartsWith(prefix) Then
                        Dim firstDelimiter As Integer = 0
                        Call ParseLine(_NetworkBuffer, 0, ",", firstDelimiter, True, True)
                        If firstDelimiter > 0 Then
                            'such as for XML messages
                            Dim remainder = Mid(_NetworkBuffer, firstDelimiter + 1).Trim
                            'Must be something after the prefix
                            If remainder > "" Then
                                Dim firstSpace = InStr(remainder, " ")
                                Dim firstCloseChevron = InStr(remainder, ">")
                                ' Exit Sub leaves the whole buffer, including any later messages,
                                ' until an arrival brings the '>'.
                                If firstCloseChevron <= 0 Then Exit Sub 'No message terminator
                                Dim firstDelimiterPosition = firstCloseChevron
                                If firstSpace > 0 And firstSpace < firstCloseChevron Then firstDelimiterPosition = firstSpace
                                Dim xmlElementName = Mid(remainder, 2, firstDelimiterPosition - 2)
                                useIndicator = "</" & xmlElementName & ">" & _MessageTerminator
                                specialHandling = True
                                Exit For
                            End If
                        End If
                        ' Stops after the first matching prefix even when no element name was
                        ' found. In that case the plain terminator is used.
                        Exit For
                    End If
                Next
            End If

            Dim out As String
            ' With an empty terminator, whatever has accumulated is raised as one message.
            If String.IsNullOrEmpty(useIndicator) Then
                out = _NetworkBuffer
                _NetworkBuffer = ""

                RaiseEvent MessageReceived(Me, New MessageEventArgs(out))
            Else
                ' Matching ignores case. With a NUL terminator and buffer "A 1", NUL, "B 2", NUL,
                ' "C", two passes raise "A 1" and "B 2". The third pass finds no terminator and
                ' leaves "C" for the next arrival.
                Dim position As Integer = _NetworkBuffer.IndexOf(useIndicator, StringComparison.OrdinalIgnoreCase)
                If position < 0 Then
                    Exit Do ' no match
                Else
                    If specialHandling Then
                        ' Special handling keeps the closing tag in the message but drops the
                        ' trailing terminator.
                        out = _NetworkBuffer.Substring(0, (position + useIndicator.Length - _MessageTerminator.Length))
                    Else
                        out = _NetworkBuffer.Substring(0, position)
                    End If
                End If
                _NetworkBuffer = _NetworkBuffer.Substring(position + useIndicator.Length)

                Dim spacePos = out.IndexOf(" "c)
                If spacePos < 0 Then spacePos = Len(out)
                ' Messages starting with "-" are removed from the buffer but raise no event.
                If out.StartsWith("-") Then
                    'For future use
                Else
                    ' ToUpper makes the check case-insensitive. "+connected v1 ready" sets
                    ' ServerInformation to "v1 ready", while a bare "+CONNECTED" sets "".
                    ' ServerInformationRecieved fires before MessageReceived for the same text.
                    Dim ackType = out.Substring(0, spacePos).ToUpper
                    If ackType = "+CONNECTED" Then ' the SQAudio reply to "NET AUDIO CONNECT [LISTEN](0,1)"
                        ServerInformation = If(spacePos < out.Length, out.Substring(spacePos + 1), "") ' it contains version & ready for play info.
                        RaiseEvent ServerInformationRecieved(Me, Nothing)
                    End If
                    RaiseEvent MessageReceived(Me, New MessageEventArgs(out))
                End If

            End If
        Loop
    End Sub

    ''' <summary>
    ''' An EventArgs wrapper for a networked message
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerDisplay("{MessageText}")>
    Public NotInheritable Class MessageEventArgs
        Inherits System.EventArgs
        Sub New(ByVal messageText As String)
            Me.MessageText = messageText
        End Sub
        Public MessageText As String ' Sent by the Server.
    End Class
    Public Class BytesReceivedEventArgs
        Inherits System.EventArgs
        Public Bytes() As Byte
    End Class

#End Region

#Region "Sending"

    ''' <summary>
    ''' Sends the message to the server
    ''' </summary>
    ''' <param name="message">The message, appended by newline if <see cref="AppendMessageTerminatorToSentMessages"/></param>
    ''' <returns>Whether the message was sent</returns>
    ''' <remarks></remarks>
    Function SendMessage(ByVal message As String, ByVal silentMode As Boolean) As Boolean
        Const logLevel As DebugMode = DebugMode.Trace
        EnterMethod2(logLevel, $"message:'{message}'")
        If _TcpClient Is Nothing Then
            ExitMethod2(logLevel, "No TCPClient")
            Return False
        End If
        ' The gate is Status, not CheckSocketConnected. A send on a dropped connection that hasn't
        ' been detected yet is attempted and ends in the catches below.
        If _Status < StatusEnum.Connected Then
            ExitMethod2(logLevel, "Not connected")
            Return False
        End If
        If AppendMessageTerminatorToSentMessages Then message &= MessageTerminator
        Dim outBytes() As Byte
        If _Encoder Is Nothing Then
            outBytes = Text.Encoding.Default.GetBytes(message)
        Else
            Dim outChars() As Char = message.ToCharArray()
            ' Flush True empties the encoder state after every message, so each message's bytes
            ' are complete and nothing carries into the next send.
            ReDim outBytes(_Encoder.GetByteCount(outChars, 0, outChars.Length, True) - 1)
            _Encoder.GetBytes(outChars, 0, outChars.Length, outBytes, 0, True)
        End If
        Dim networkStream As NetworkStream
        Try
            networkStream = _TcpClient.GetStream

            If networkStream Is Nothing Then
                ExitMethod2(logLevel, "No NetworkStream")
                Return False
            End If
            ' Writes go to the same stream the read loop reads from. A NetworkStream allows one
            ' read and one write to run at the same time.
            networkStream.Write(outBytes, 0, outBytes.Length)
            networkStream.Flush()
            RaiseEvent MessageSent(Me, New MessageEventArgs(message))

            ExitMethod2(logLevel)
            Return True
        Catch IOEx As System.IO.IOException
            ' IOException covers a connection the peer dropped. ObjectDisposedException, a client
            ' closed locally, returns False without a report.
            ReportError(Nothing, $"IOException ", IOEx)
            ExitMethod2(logLevel)
            Return False
        Catch obe As System.ObjectDisposedException
            ExitMethod2(logLevel)
            Return False
        Catch generalException As Exception
            ReportError(String.Format(My.Resources.GeneralResources.SendingMessageToNetwork0Text, message), generalException, silentMode)
            ExitMethod2(logLevel)
            Return False
        End Try
    End Function

#End Region

#Region "Encoding"

    ''' <summary>
    ''' _Encoder and _Decoder stay Nothing until the Encoding property is set, so by default both
    ''' directions use the Encoding.Default fallback paths.
    ''' </summary>
    Private _Encoding As Text.Encoding = System.Text.Encoding.Default
    Private _Encoder As Text.Encoder
    Private _Decoder As Text.Decoder

    Property Encoding As Text.Encoding
        Get
            Return _Encoding
        End Get
        Set(value As Text.Encoding)
            ' Builds a fresh encoder and decoder, discarding any partial character held by the
            ' previous decoder.
            _Encoding = value
            If _Encoding IsNot Nothing Then
                _Encoder = _Encoding.GetEncoder
                _Decoder = _Encoding.GetDecoder
            Else
                _Encoder = Nothing
                _Decoder = Nothing
            End If
        End Set
    End Property

#End Region


    Async Function SendMessageAsync(message As String, silentMode As Boolean, ct As CancellationToken) As Task(Of Boolean)
        Const logLevel As DebugMode = DebugMode.Trace

        If message Is Nothing Then
            Return False
        End If

        ' A 500-character message logs its first 200 characters plus "... (Length: 500)". The full
        ' message is still sent.
        Dim loggedMessage = If(message.Length > 200, message.Substring(0, 200) & "... (Length: " & message.Length & ")", message)
        EnterMethod2(logLevel, $"message:'{loggedMessage}'")
        If _TcpClient Is Nothing Then
            ExitMethod2(logLevel, "No TCPClient")
            Return False
        End If
        If _Status < StatusEnum.Connected Then
            ExitMethod2(logLevel, "Not connected")
            Return False
        End If
        If AppendMessageTerminatorToSentMessages Then message &= MessageTerminator
        Dim outBytes() As Byte
        If _Encoder Is Nothing Then
            outBytes = Text.Encoding.Default.GetBytes(message)
        Else
            Dim outChars() As Char = message.ToCharArray()
            ReDim outBytes(_Encoder.GetByteCount(outChars, 0, outChars.Length, True) - 1)
            _Encoder.GetBytes(outChars, 0, outChars.Length, outBytes, 0, True)
        End If
        Dim networkStream As NetworkStream
        Try
            networkStream = _TcpClient.GetStream

            If networkStream Is Nothing Then
                ExitMethod2(logLevel, "No NetworkStream")
                Return False
            End If
            Await networkStream.WriteAsync(outBytes, 0, outBytes.Length, ct)
            Await networkStream.FlushAsync(ct)
            RaiseEvent MessageSent(Me, New MessageEventArgs(message))

            ExitMethod2(logLevel)
            Return True
        Catch tce As TaskCanceledException
            ReportError(Nothing, String.Format(My.Resources.GeneralResources.MessageSendWasCancelled0Text, loggedMessage), tce, True)
            ExitMethod2(logLevel)
            Return False
        Catch IOEx As System.IO.IOException
            ReportError(Nothing, $"IOException ", IOEx)
            ExitMethod2(logLevel)
            Return False
        Catch obe As System.ObjectDisposedException
            ExitMethod2(logLevel)
            Return False
        Catch generalException As Exception
            ReportError(Nothing, String.Format(My.Resources.GeneralResources.SendingMessageToNetwork0Text, loggedMessage), generalException, silentMode)
            ExitMethod2(logLevel)
            Return False
        End Try
    End Function
    Async Function SendMessageWithTimeoutAsync(ByVal message As String, ByVal silentMode As Boolean, ByVal timeout As TimeSpan, ct As CancellationToken) As Task(Of Boolean)
        ' A zero or negative timeout returns False without sending anything.
        If timeout <= TimeSpan.Zero Then
            Return False
        End If
        Dim sendMessageTask = SendMessageAsync(message, silentMode, ct)
        Dim TimeoutTask = Task.Delay(timeout)
        Dim CancelTask = Task.Delay(System.Threading.Timeout.Infinite, ct)
        ' The send, the timeout and the caller's cancellation are raced, and WhenAny returns
        ' whichever finishes first.
        Dim completed = Await Task.WhenAny(sendMessageTask, TimeoutTask, CancelTask)
        If completed Is sendMessageTask Then
            Return Await sendMessageTask
        End If
        'Timeout or cancel
        StopConnection()
        If completed Is CancelTask Then
            ' CancelTask finishes first only when ct was cancelled, so this throws
            ' OperationCanceledException to the caller.
            ct.ThrowIfCancellationRequested()  ' throws OperationCanceledException / TaskCanceledException
        End If
        Return False  ' timeout: best-effort cancel + silent fail
    End Function

End Class

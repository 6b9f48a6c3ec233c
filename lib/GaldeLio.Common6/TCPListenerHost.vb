Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace GaldeLio.Common6
    ''' <summary>The state of a background listener.</summary>
    Public Enum BackgroundWorkerStatus
        Stopped
        Running
    End Enum

    ''' <summary>
    ''' Listens on a TCP port for clients that send text lines ended by CR, LF or CRLF. Each read's
    ''' complete lines reach MessagesReceived together; replies go back on the client's stream.
    ''' </summary>
    Public Class TCPListenerHost

        Public Event ClientConnected(sender As TCPListenerHost, e As ClientConnectedEventArgs)
        Public Event ClientDisconnected(sender As TCPListenerHost, e As ClientConnectedEventArgs)
        Public Event MessagesReceived(sender As TCPListenerHost, e As MessagesReceivedEventArgs)

        Private ReadOnly _Port As Integer
        Private _Listener As TcpListener
        ''' <summary>
        ''' The list is shared by the accept loop, each client's serve loop and Shutdown; every
        ''' access to it is under SyncLock on the list.
        ''' </summary>
        Private ReadOnly _Clients As New List(Of TcpClient)

        Public Sub New(port As Integer)
            _Port = port
        End Sub

        ''' <summary>A client silent for longer than this is dropped; a negative span never drops it.</summary>
        Public Property ConnectionTimeout As TimeSpan = TimeSpan.FromMilliseconds(-1)

        ''' <summary>Sent to each client as it connects, unless empty.</summary>
        Public Property WelcomeMessage As String

        ''' <summary>
        ''' Startup sets this to Running before the accept loop starts, because the loop runs only
        ''' while it is Running.
        ''' </summary>
        Public Property Status As BackgroundWorkerStatus = BackgroundWorkerStatus.Stopped

        Public Sub Startup()
            _Listener = New TcpListener(IPAddress.Any, _Port)
            _Listener.Start()
            Status = BackgroundWorkerStatus.Running
            ' The loop is not awaited: it runs on its own and Startup returns at once.
            AcceptClientsAsync(_Listener)
        End Sub

        Public Sub Shutdown()
            ' Status is cleared before the listener stops, so the accept loop leaves instead of
            ' waiting again; stopping the listener makes the pending accept throw.
            Status = BackgroundWorkerStatus.Stopped
            _Listener?.Stop()
            SyncLock _Clients
                For Each client In _Clients
                    ' Closing a client makes its pending read throw, so its serve loop ends,
                    ' removes it from the list (already cleared here, so nothing is removed) and
                    ' raises ClientDisconnected.
                    client.Close()
                Next
                _Clients.Clear()
            End SyncLock
        End Sub

        ''' <summary>Writes the message and a CRLF to the stream.</summary>
        Public Async Function SendMessageAsync(stream As Stream, message As String) As Task
            ' This uses the system's default encoding, the same one that incoming bytes are
            ' decoded with.
            Dim bytes = Text.Encoding.Default.GetBytes(message & vbCrLf)
            Await stream.WriteAsync(bytes, 0, bytes.Length)
            Await stream.FlushAsync()
        End Function

        Private Async Sub AcceptClientsAsync(listener As TcpListener)
            Do While Status = BackgroundWorkerStatus.Running
                Dim client As TcpClient
                Try
                    client = Await listener.AcceptTcpClientAsync()
                Catch ex As Exception
                    ' The listener was stopped.
                    Exit Do
                End Try
                SyncLock _Clients
                    _Clients.Add(client)
                End SyncLock
                ' The client is served without awaiting, so the loop can accept the next client at
                ' once.
                ServeClientAsync(client)
            Loop
        End Sub

        Private Async Sub ServeClientAsync(client As TcpClient)
            Dim e As New ClientConnectedEventArgs(client)
            Try
                RaiseEvent ClientConnected(Me, e)
                Dim stream = client.GetStream()
                ' In VB a Nothing string compares as empty, so both Nothing and "" send no
                ' welcome.
                If WelcomeMessage > "" Then Await SendMessageAsync(stream, WelcomeMessage)

                Dim buffer(4095) As Byte
                Dim pending As String = ""
                Do
                    Dim read As Task(Of Integer) = stream.ReadAsync(buffer, 0, buffer.Length)
                    ' Whichever task finishes first wins: if the delay does, the client has been
                    ' silent too long and is dropped. A timeout of -1 ms means Task.Delay never
                    ' finishes.
                    If Await Task.WhenAny(read, Task.Delay(ConnectionTimeout)) IsNot read Then Exit Do
                    Dim count = Await read
                    ' Zero bytes means the client closed its side.
                    If count = 0 Then Exit Do

                    ' All three line ends become CR. For example, a read of "AB" & CRLF & "C"
                    ' leaves pending as "AB" & CR & "C"; the last CR is at 2, so "AB" is sent and
                    ' "C" is kept for the next read.
                    pending &= Text.Encoding.Default.GetString(buffer, 0, count).Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
                    Dim lineEnd = pending.LastIndexOf(vbCr, StringComparison.Ordinal)
                    If lineEnd < 0 Then Continue Do
                    ' Text after the last line end waits for the rest of its line.
                    Dim messages = pending.Substring(0, lineEnd).Split(ControlChars.Cr).Where(Function(m) m > "").ToList()
                    pending = pending.Substring(lineEnd + 1)
                    If messages.Count > 0 Then RaiseEvent MessagesReceived(Me, New MessagesReceivedEventArgs(messages, client))
                Loop
            Catch ex As Exception
                ' The client went away.
            End Try

            ' This is reached both on a normal end and after any failure, so the client is removed
            ' and closed before ClientDisconnected is raised with the same arguments as
            ' ClientConnected.
            SyncLock _Clients
                _Clients.Remove(client)
            End SyncLock
            client.Close()
            RaiseEvent ClientDisconnected(Me, e)
        End Sub

        Public Class ClientConnectedEventArgs
            Inherits EventArgs

            Public ReadOnly Property Client As TcpClient

            Public Sub New(client As TcpClient)
                Me.Client = client
            End Sub
        End Class

        Public Class MessagesReceivedEventArgs
            Inherits EventArgs

            ''' <summary>
            ''' Messages holds only the non-empty lines, without their line ends, in the order they
            ''' were received.
            ''' </summary>
            Public ReadOnly Property Messages As List(Of String)
            Public ReadOnly Property Client As TcpClient

            Public Sub New(messages As List(Of String), client As TcpClient)
                Me.Messages = messages
                Me.Client = client
            End Sub
        End Class

    End Class
End Namespace

Imports System.Net
Imports System.Threading

Namespace MyriadPlayoutStatus6

''' <summary>
''' Provides method to allow any connected TCPConnection message to be sent
''' </summary>
Public Class TCPConnectionMessageSender

    ''' <summary>
    ''' Each event handler for this connection sets _SendMessageCompleted. Only MessageSent and the
    ''' Connected handler can record success.
    ''' </summary>
    Private WithEvents _TcpConnection As TCPConnection

    Public ReadOnly Property TcpConnection() As TCPConnection
        Get
            Return _TcpConnection
        End Get
    End Property

    Private _Message As String
    Private _SilentMode As Boolean
    ''' <summary>
    ''' SendMessage waits on this signal. The outcome handlers and Shutdown set it. Because message,
    ''' mode and result are held in fields, an instance handles one send at a time.
    ''' </summary>
    Private ReadOnly _SendMessageCompleted As ManualResetEventSlim = New ManualResetEventSlim(False)
    Private _SendResult As Boolean


    ''' <summary>
    ''' A connection failure releases the waiting send and leaves _SendResult at False.
    ''' </summary>
    Private Sub _TcpConnection_ConnectionException(ByVal sender As TCPConnection,
                                                   ByVal exception As Exception) Handles _TcpConnection.ConnectionException

        _SendMessageCompleted.Set()
    End Sub

    Private Sub _TcpConnection_Disconnected(ByVal sender As TCPConnection, ByVal e As EventArgs) Handles _TcpConnection.Disconnected

        _SendMessageCompleted.Set()
    End Sub

    Private Sub _TcpConnection_MessageSent(ByVal sender As Object, ByVal e As TCPConnection.MessageEventArgs) _
        Handles _TcpConnection.MessageSent

        _SendResult = True
        _SendMessageCompleted.Set()
    End Sub

    ''' <summary>
    ''' Blocks creating an instance without a connection.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Marked obsolete with error set to True, so any call to this overload fails to compile.
    ''' </summary>
    <Obsolete("Use LogAllMessagesToDebugFile overload instead", True)>
    Public Sub New(ByVal debugMode As DebugMode)
        _TcpConnection = New TCPConnection(debugMode)
    End Sub

    ''' <summary>
    ''' Creates a new TCPConnection and uses it to send the message provided.
    ''' </summary>
    ''' <param name="logAllMessagesToDebugFile">If true, logs all messages sent to the debug file, setting a value of false means no messages sent will be logged.</param>
    Public Sub New(ByVal logAllMessagesToDebugFile As Boolean)
        _TcpConnection = New TCPConnection(logAllMessagesToDebugFile)
    End Sub

    ''' <summary>
    ''' Returns False without connecting when the address is blank or the port is outside 1 to
    ''' IPEndPoint.MaxPort; port 0, for example, returns False. Otherwise it connects, blocks until
    ''' an outcome or the timeout, and always stops the connection before returning the recorded
    ''' result.
    ''' </summary>
    Public Function SendMessage(ByVal ipAddress As String,
                                ByVal ipPort As Integer,
                                ByVal message As String,
                                ByVal timeout As TimeSpan,
                                ByVal silentMode As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(ipAddress) Then
            Return False
        End If

        If Not IsInRange(ipPort, 1, IPEndPoint.MaxPort) Then
            Return False
        End If

        _Message = message
        _SilentMode = silentMode
        _SendResult = False

        ' The signal is reset before connecting, so a signal left from an earlier send cannot
        ' release this wait early.
        _SendMessageCompleted.Reset()
        _TcpConnection.StartConnectionAsync(ipAddress, ipPort, silentMode)
        ' The wait's return value is ignored; after a timeout with no outcome, _SendResult is
        ' still False.
        _SendMessageCompleted.Wait(timeout)

        If _TcpConnection IsNot Nothing Then
            _TcpConnection.StopConnection()
        End If

        Return _SendResult
    End Function

    Public Sub Shutdown()
        If _TcpConnection IsNot Nothing Then
            _TcpConnection.StopConnection()
            _TcpConnection = Nothing
        End If

        ' Setting the signal releases any SendMessage call that is still waiting.
        _SendMessageCompleted.Set()
    End Sub

    ''' <summary>
    ''' A blank or Nothing message counts as success without anything being sent. A send that
    ''' returns False records failure. A successful send leaves success for the MessageSent handler
    ''' to set. Finally always releases the waiting caller, even when the send throws.
    ''' </summary>
    Private Async Sub _TcpConnection_Connected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Connected
        Await Task.Delay(10)
        Try
            If _Message > "" Then
                Dim result = Await sender.SendMessageAsync(_Message, _SilentMode, CancellationToken.None)
                If Not result Then
                    _SendResult = False
                End If
            Else
                _SendResult = True
            End If
        Catch ex As Exception
            _SendResult = False
        Finally
            _SendMessageCompleted.Set()
        End Try

    End Sub

End Class
End Namespace

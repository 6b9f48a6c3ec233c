' Keeps a TCP session with a Calrec console open, exchanges checksummed binary frames over it, and
' mirrors per-fader state that callers can read or change. StartConnectionAsync starts a
' background loop that connects, sends the console-information request, raises Connected and then
' reads until the link drops, retrying every five seconds. Incoming bytes are single ACK or NAK
' markers or SOH frames, and frames pass their checksum before ProcessCommand updates the shared
' FaderState dictionary and raises events. Outgoing writes all go through SendCommandAsync, which
' builds the frame and serialises writers with a semaphore. StopConnection cancels the loop and
' closes the socket.
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Mixers.Calrec

Public Class CalrecCscpClient
    Implements IDisposable

    Public Event Connected()
    Public Event FaderLevelChanged(fader As CalrecFaderState, level As Integer)
    Public Event FaderChannelOnOffChanged(fader As CalrecFaderState, isOn As Boolean)
    Public Event FaderPflChanged(fader As CalrecFaderState, pflOn As Boolean)
    Public Event FaderLabelReceived(fader As CalrecFaderState, label As String)
    Public Event FaderAssignmentReceived(fader As CalrecFaderState, audioType As Integer, audioWidth As Integer, calrecId As Integer)
    Public Event AckReceived()
    Public Event NakReceived(errorByte As Byte)
    Public Event ProtocolError(message As String)

    ''' <summary>
    ''' Marks the start of a frame in both directions; the read loop treats ACK and NAK as
    ''' standalone one-byte messages instead.
    ''' </summary>
    Private Const SOH As Byte = &HF1
    Private Const ACK As Byte = &H4
    Private Const NAK As Byte = &H5
    Private Const DeviceCalrec As Byte = 0

    Private Const CmdWriteFaderLevel As UShort = &H8000
    Private Const CmdWriteFaderCut As UShort = &H8001
    Private Const CmdWriteFaderPfl As UShort = &H8005

    Private _tcp As TcpClient
    Private _stream As NetworkStream
    Private _cts As CancellationTokenSource
    ''' <summary>
    ''' Lets only one frame be written at a time, so concurrent SetFader calls cannot interleave
    ''' their bytes on the stream.
    ''' </summary>
    Private ReadOnly _sendLock As New SemaphoreSlim(1, 1)

    Private _host As String
    Private _port As Integer
    Private _connectionCts As CancellationTokenSource
    Private _readerTask As Task
    Private _connectionTask As Task

    Private Const CmdReadFaderLevel As UShort = 0
    Private Const CmdReadFaderCut As UShort = 1
    Private Const CmdReadFaderPfl As UShort = 5
    Private Const CmdReadFaderLabel As UShort = 11
    Private Const CmdReadFaderAssignment As UShort = 17

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Only reports the current socket; between retries both fields are cleared, so this is
            ' False while the loop waits to reconnect.
            Return _tcp IsNot Nothing AndAlso _tcp.Connected AndAlso _stream IsNot Nothing
        End Get
    End Property

    Public Sub StopConnection()

        If _connectionCts IsNot Nothing Then
            ' Cancelling stops the retry delay and ends the read loop, and closing the socket
            ' unblocks any read still pending; clearing _connectionCts lets StartConnectionAsync
            ' be called again.
            _connectionCts.Cancel()
            Try
                _stream?.Close()
                _tcp?.Close()
            Catch
            End Try
            _stream = Nothing
            _tcp = Nothing
            _connectionCts.Dispose()
            _connectionCts = Nothing
        End If
    End Sub

    Private Sub ProcessCommand(command As UShort, data As Byte())
        Select Case command
            Case CmdWriteFaderLevel
                ' Each case checks the minimum payload length before indexing, so a short frame is
                ' dropped silently. The fader number is not range-checked here, so any value from
                ' 0 to 65535 creates a dictionary entry.
                If data.Length < 4 Then Return
                Dim faderNumber = ToUInt16(data(0), data(1))
                Dim level = ToUInt16(data(2), data(3))
                ' The Try also catches exceptions thrown by event handlers, so a faulty subscriber
                ' cannot stop the read loop.
                Try
                    Dim fader = GetFaderState(faderNumber)
                    fader.Level = level
                    RaiseEvent FaderLevelChanged(fader, level)
                Catch ex As Exception
                End Try

            Case CmdWriteFaderCut
                If data.Length < 3 Then Return
                Dim faderNumber = ToUInt16(data(0), data(1))
                ' Only a byte value of 1 counts as on; every other value is treated as off.
                Dim onOff = data(2) = 1
                Try
                    Dim fader = GetFaderState(faderNumber)
                    fader.IsOn = onOff
                    RaiseEvent FaderChannelOnOffChanged(fader, onOff)
                Catch ex As Exception
                End Try

            Case CmdWriteFaderPfl
                If data.Length < 3 Then Return
                Dim faderNumber = ToUInt16(data(0), data(1))
                Dim pflOn = data(2) = 1
                Try
                    Dim fader = GetFaderState(faderNumber)
                    fader.PflOn = pflOn
                    RaiseEvent FaderPflChanged(fader, pflOn)
                Catch ex As Exception
                End Try

            ' Handles the reply to read command 11 (&H8000 + 11), which is the command
            ' ReadFaderStateAsync sends for labels.
            Case &H800B
                If data.Length < 3 Then Return
                Dim faderNumber = ToUInt16(data(0), data(1))
                ' The label runs from payload offset 2 up to the first zero byte, or to the end of
                ' the payload if there is no zero byte.
                Dim labelText As String = Encoding.ASCII.GetString(data.Skip(2).TakeWhile(Function(b) b <> 0).ToArray())
                Try
                    Dim fader = GetFaderState(faderNumber)
                    fader.Label = labelText
                    RaiseEvent FaderLabelReceived(fader, labelText)
                Catch ex As Exception
                End Try

            ' Handles the reply to read command 17 (&H8000 + 17): two fader bytes, one type byte,
            ' one width byte, then a 16-bit id.
            Case &H8011
                If data.Length < 6 Then Return
                Dim faderNumber = ToUInt16(data(0), data(1))
                Dim audioType As Integer = data(2)
                Dim audioWidth As Integer = data(3)
                Dim calrecId = ToUInt16(data(4), data(5))
                Try
                    Dim fader = GetFaderState(faderNumber)
                    fader.AudioType = audioType
                    fader.AudioWidth = audioWidth
                    fader.CalrecId = calrecId
                    RaiseEvent FaderAssignmentReceived(fader, audioType, audioWidth, calrecId)
                Catch ex As Exception
                End Try
        End Select
    End Sub

    Private Shared Function CalculateChecksum(cmdMsb As Byte, cmdLsb As Byte, data As Byte()) As Byte
        Dim bytes As New List(Of Byte) From {cmdMsb, cmdLsb}
        bytes.AddRange(data)
        Return CalculateChecksum(bytes.ToArray())
    End Function

    ''' <summary>
    ''' Returns the two's complement of the byte sum, so the summed bytes plus the checksum come to
    ''' 0 modulo 256. For example, command 80 00 with data 00 05 00 01 sums to &amp;H86, giving
    ''' &amp;H7A, and &amp;H86 + &amp;H7A = &amp;H100.
    ''' </summary>
    Private Shared Function CalculateChecksum(bytes As Byte()) As Byte
        Dim total As Integer = 0
        For Each b In bytes
            total = (total + b) And &HFF
        Next
        Return CByte((-total) And &HFF)
    End Function

    ''' <summary>
    ''' Joins a big-endian pair of bytes; for example, &amp;H01, &amp;H2C gives 300.
    ''' </summary>
    Private Shared Function ToUInt16(msb As Byte, lsb As Byte) As Integer
        Return (CInt(msb) << 8) Or lsb
    End Function

    Private Shared Function HighByte(value As Integer) As Byte
        Return CByte((value >> 8) And &HFF)
    End Function

    Private Shared Function LowByte(value As Integer) As Byte
        Return CByte(value And &HFF)
    End Function

    Private Shared Sub ValidateFaderNumber(faderNumber As Integer)
        ' Outgoing commands are limited to faders 0 to 191; incoming frames are not checked
        ' against this range.
        If faderNumber < 0 OrElse faderNumber > 191 Then
            Throw New ArgumentOutOfRangeException(NameOf(faderNumber), "Fader number must be 0 to 191.")
        End If
    End Sub

    Friend Function GetFaderState(faderNumber As Integer) As CalrecFaderState
        ' GetOrAdd creates an entry on first use, so callers always get a live object that later
        ' replies will update.
        Return FaderState.GetOrAdd(faderNumber, Function(n) New CalrecFaderState With {.FaderNumber = n})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopConnection()
        _sendLock?.Dispose()
    End Sub

    ''' <summary>
    ''' Returns as soon as the loop is scheduled. Failures while connecting come back as
    ''' ProtocolError events, not as exceptions from this call.
    ''' </summary>
    Public Async Function StartConnectionAsync(host As String, port As Integer) As Task
        If _connectionCts IsNot Nothing Then
            Throw New InvalidOperationException("Connection already started.")
        End If
        _host = host
        _port = port
        _connectionCts = New CancellationTokenSource()
        _connectionTask = Task.Run(Function() ConnectionLoopAsync(_connectionCts.Token))
        Await Task.CompletedTask
    End Function

    Private Async Function ConnectionLoopAsync(token As CancellationToken) As Task
        ' Each pass uses a new TcpClient. The token is checked again after ConnectAsync, because
        ' the connect call itself is not given the token.
        While Not token.IsCancellationRequested
            Dim tcp As New TcpClient()
            Dim stream As NetworkStream = Nothing
            Try
                _tcp = tcp
                Await tcp.ConnectAsync(_host, _port)
                token.ThrowIfCancellationRequested()
                stream = tcp.GetStream()
                _stream = stream

                ' The request is sent before Connected is raised, so handlers can send commands as
                ' soon as they are notified.
                Await ReadConsoleInformationAsync()
                RaiseEvent Connected()

                ' ReadLoopAsync reports its own errors and returns normally when the stream
                ' closes, so control falls through to the delay and reconnect.
                Await ReadLoopAsync(token)
            Catch ex As OperationCanceledException
                Exit While
            Catch ex As Exception
                RaiseEvent ProtocolError($"Calrec connection lost: {ex.Message}")
            Finally
                Try
                    stream?.Close()
                    tcp.Close()
                Catch
                End Try
                ' Clears the shared fields only if they still point at this pass's objects, so a
                ' newer connection's socket is not wiped out.
                Interlocked.CompareExchange(_stream, Nothing, stream)
                Interlocked.CompareExchange(_tcp, Nothing, tcp)
            End Try

            If token.IsCancellationRequested Then Exit While
            Try
                ' Waits five seconds between attempts, and the token can cut the wait short.
                Await Task.Delay(TimeSpan.FromSeconds(5), token)
            Catch ex As OperationCanceledException
                Exit While
            End Try
        End While
    End Function

    Public Async Function SetFaderChannelOnAsync(faderNumber As Integer, isOn As Boolean) As Task
        ValidateFaderNumber(faderNumber)
        Dim onOffByte As Byte = If(isOn, CByte(1), CByte(0))
        Dim data As Byte() = {HighByte(faderNumber), LowByte(faderNumber), onOffByte}
        Await SendCommandAsync(CmdWriteFaderCut, data)
    End Function

    Public Async Function SetFaderLevelAsync(faderNumber As Integer, level As Integer) As Task
        ValidateFaderNumber(faderNumber)
        If level < 0 OrElse level > &H3FF Then
            Throw New ArgumentOutOfRangeException(NameOf(level), "Fader level must be 0 to 1023.")
        End If
        Dim data As Byte() = {HighByte(faderNumber), LowByte(faderNumber), HighByte(level), LowByte(level)}
        Await SendCommandAsync(CmdWriteFaderLevel, data)
    End Function

    Public Async Function SetFaderPFLAsync(faderNumber As Integer, pflOn As Boolean) As Task
        ValidateFaderNumber(faderNumber)
        Dim onOffByte As Byte = If(pflOn, CByte(1), CByte(0))
        Dim data As Byte() = {HighByte(faderNumber), LowByte(faderNumber), onOffByte}
        Await SendCommandAsync(CmdWriteFaderPfl, data)
    End Function

    Public Async Function ReadConsoleInformationAsync() As Task
        ' Command 8 has no payload, so the frame carries a length byte of 2.
        Await SendCommandAsync(8, Array.Empty(Of Byte)())
    End Function

    Private Async Function SendCommandAsync(command As UShort, data As Byte()) As Task
        ' Takes a snapshot of the stream before waiting on the lock, so a reconnect during the
        ' wait does not switch streams partway through a frame.
        Dim stream As NetworkStream = _stream
        If stream Is Nothing Then
            Throw New InvalidOperationException("Not connected.")
        End If

        Await _sendLock.WaitAsync()
        Try
            Dim cmdMsb = CByte((command >> 8) And &HFF)
            Dim cmdLsb = CByte(command And &HFF)
            ' The length byte counts the two command bytes plus the data. A payload longer than
            ' 253 bytes makes CByte throw an OverflowException.
            Dim packetLength As Byte = CByte(2 + data.Length)

            ' Frame layout is SOH, length, device byte 0, command high byte, command low byte,
            ' data, then a checksum over the command and data only.
            Dim frame As New List(Of Byte) From {
                &HF1,
                packetLength,
                &H0,
                cmdMsb,
                cmdLsb
            }
            frame.AddRange(data)
            frame.Add(CalculateChecksum(cmdMsb, cmdLsb, data))
            Await stream.WriteAsync(frame.ToArray(), 0, frame.Count)
        Finally
            _sendLock.Release()
        End Try
    End Function

    Private Async Function ReadLoopAsync(token As CancellationToken) As Task
        Try
            While Not token.IsCancellationRequested
                Dim nextByte As Byte? = Await ReadByteAsync(token)
                If nextByte Is Nothing Then Exit While
                Dim marker As Byte = nextByte.Value

                ' Any other byte is skipped on its own, so after stray bytes the reader picks up
                ' again at the next ACK, NAK or SOH.
                Select Case marker
                    Case ACK
                        RaiseEvent AckReceived()
                    Case NAK
                        Dim errByte As Byte? = Await ReadByteAsync(token)
                        If errByte IsNot Nothing Then
                            RaiseEvent NakReceived(errByte.Value)
                        Else
                            RaiseEvent ProtocolError("NAK received without error byte.")
                        End If
                    Case SOH
                        Await ReadFrameAfterSohAsync(token)
                End Select
            End While
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Errors are reported and the method returns normally; the connection loop then closes
            ' the socket and retries.
            RaiseEvent ProtocolError(ex.Message)
        End Try
    End Function

    Private Async Function ReadFrameAfterSohAsync(token As CancellationToken) As Task
        Dim lenByte As Byte? = Await ReadByteAsync(token)
        If lenByte Is Nothing Then Return

        Dim frameLen As Integer = lenByte.Value

        ' This second header byte is read and discarded; it lines up with the device byte that
        ' SendCommandAsync writes.
        Dim sizeByte As Byte? = Await ReadByteAsync(token)
        If sizeByte Is Nothing Then Return

        Dim frameBuffer As Byte() = New Byte(frameLen - 1) {}
        ' The length counts the command bytes plus the payload, so the buffer holds the command in
        ' its first two bytes.
        Await ReadExactAsync(frameBuffer, token)

        Dim checksumByte As Byte? = Await ReadByteAsync(token)
        If checksumByte Is Nothing Then Return

        ' The checksum is verified before the length check. A zero-length frame has a checksum of
        ' 0, so a matching zero byte passes and then fails with "Frame too short".
        Dim computedChecksum As Byte = CalculateChecksum(frameBuffer)
        If computedChecksum <> checksumByte.Value Then
            RaiseEvent ProtocolError($"Checksum mismatch. Expected {computedChecksum:X2}, got {checksumByte.Value:X2}.")
            Return
        End If

        If frameBuffer.Length < 2 Then
            RaiseEvent ProtocolError("Frame too short.")
            Return
        End If

        Dim command As UShort = CUShort((CInt(frameBuffer(0)) << 8) Or CInt(frameBuffer(1)))
        Dim payload As Byte() = frameBuffer.Skip(2).ToArray()
        ProcessCommand(command, payload)
    End Function

    Private Async Function ReadByteAsync(token As CancellationToken) As Task(Of Byte?)
        Dim buffer As Byte() = New Byte(0) {}
        Dim read As Integer = Await _stream.ReadAsync(buffer, 0, 1, token)
        ' A zero-byte read means the peer closed the connection, which is returned as Nothing
        ' instead of an exception.
        If read = 0 Then Return Nothing
        Return buffer(0)
    End Function

    Private Async Function ReadExactAsync(buffer As Byte(), token As CancellationToken) As Task
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim read As Integer = Await _stream.ReadAsync(buffer, offset, buffer.Length - offset, token)
            ' A close partway through a frame throws instead of returning a partial buffer, and
            ' ReadLoopAsync reports it as a ProtocolError.
            If read = 0 Then
                Throw New InvalidOperationException("Connection closed while reading frame.")
            End If
            offset += read
        End While
    End Function

    ''' <summary>
    ''' Written from the background read loop while callers may read it, which is why a concurrent
    ''' dictionary is used.
    ''' </summary>
    Public ReadOnly FaderState As New ConcurrentDictionary(Of Integer, CalrecFaderState)

    Public Async Function ReadFaderStateAsync(faderNumber As Integer) As Task

        ValidateFaderNumber(faderNumber)
        ' Creates the entry up front so that it exists even before any reply has arrived.
        Dim fader = GetFaderState(faderNumber)
        Dim faderBytes As Byte() = {HighByte(faderNumber), LowByte(faderNumber)}

        ' Sends the five read requests (level, cut, PFL, label, assignment) in order, and does not
        ' wait for their replies; the replies arrive later through ProcessCommand and the fader
        ' events.
        Await SendCommandAsync(0, faderBytes)
        Await SendCommandAsync(1, faderBytes)
        Await SendCommandAsync(5, faderBytes)
        Await SendCommandAsync(11, faderBytes)
        Await SendCommandAsync(17, faderBytes)

    End Function

End Class
End Namespace

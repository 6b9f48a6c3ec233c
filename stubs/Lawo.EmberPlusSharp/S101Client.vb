' Stand-in for Lawo's EmberPlusSharp: the S101 link an Ember+ consumer talks over. Frames are
' BOF (FE), the escaped message (FD then byte Xor 20 for bytes from F8) with its CRC-CCITT, EOF (FF).

Namespace Lawo.IO
    Public Delegate Function ReadAsyncCallback(buffer As Byte(), offset As Integer, count As Integer, cancellationToken As CancellationToken) As Task(Of Integer)
    Public Delegate Function WriteAsyncCallback(buffer As Byte(), offset As Integer, count As Integer, cancellationToken As CancellationToken) As Task

    Public Class ConnectionLostEventArgs
        Inherits EventArgs

        Public Sub New(exception As Exception)
            Me.Exception = exception
        End Sub

        Public ReadOnly Property Exception As Exception
    End Class
End Namespace

Namespace Lawo.EmberPlusSharp.S101
    Public Class S101Client
        Implements IDisposable

        Private Const EmberMessage As Byte = &HE
        Private Const EmberCommand As Byte = 0
        Private Const KeepAliveRequest As Byte = 1
        Private Const KeepAliveResponse As Byte = 2

        Private ReadOnly _Connection As IDisposable
        Private ReadOnly _Read As Lawo.IO.ReadAsyncCallback
        Private ReadOnly _Write As Lawo.IO.WriteAsyncCallback
        Private ReadOnly _Cancel As New CancellationTokenSource
        Private ReadOnly _WriteLock As New SemaphoreSlim(1)
        Private _Payload As New List(Of Byte)

        Public Event ConnectionLost(sender As Object, e As Lawo.IO.ConnectionLostEventArgs)
        Friend Event EmberDataReceived(payload As Byte())

        Public Sub New(connection As IDisposable, readAsync As Lawo.IO.ReadAsyncCallback, writeAsync As Lawo.IO.WriteAsyncCallback)
            _Connection = connection
            _Read = readAsync
            _Write = writeAsync
            Dim reading = Task.Run(AddressOf ReadLoopAsync)
        End Sub

        Private Async Function ReadLoopAsync() As Task
            Dim buffer(4095) As Byte
            Dim frame As New List(Of Byte)
            Dim inFrame = False, escaped = False
            Try
                Do
                    Dim count = Await _Read(buffer, 0, buffer.Length, _Cancel.Token)
                    If count = 0 Then Throw New System.IO.EndOfStreamException("The provider closed the connection.")
                    For i = 0 To count - 1
                        Dim b = buffer(i)
                        If b = &HFE Then
                            frame.Clear() : inFrame = True : escaped = False
                        ElseIf Not inFrame Then
                        ElseIf b = &HFF Then
                            inFrame = False
                            Await ProcessFrameAsync(frame.ToArray)
                        ElseIf b = &HFD Then
                            escaped = True
                        Else
                            frame.Add(If(escaped, CByte(b Xor &H20), b))
                            escaped = False
                        End If
                    Next
                Loop
            Catch ex As Exception
                If Not _Cancel.IsCancellationRequested Then RaiseEvent ConnectionLost(Me, New Lawo.IO.ConnectionLostEventArgs(ex))
            End Try
        End Function

        Private Async Function ProcessFrameAsync(frame As Byte()) As Task
            If frame.Length < 6 OrElse Crc(frame, frame.Length - 2) <> (frame(frame.Length - 2) Or (CInt(frame(frame.Length - 1)) << 8)) Then Return
            If frame(1) <> EmberMessage Then Return
            Select Case frame(2)
                Case KeepAliveRequest
                    Await SendFrameAsync({0, EmberMessage, KeepAliveResponse, 1})
                Case EmberCommand
                    ' slot, message, command, version, flags, dtd, application bytes count, application bytes
                    If frame.Length < 9 Then Return
                    Dim flags = frame(4)
                    Dim start = 7 + frame(6)
                    If (flags And &H80) <> 0 Then _Payload = New List(Of Byte)
                    _Payload.AddRange(frame.Skip(start).Take(frame.Length - 2 - start))
                    If (flags And &H40) <> 0 Then RaiseEvent EmberDataReceived(_Payload.ToArray)
            End Select
        End Function

        ''' <summary>Sends one Ember+ (Glow) message in a single S101 packet.</summary>
        Friend Function SendEmberAsync(payload As Byte()) As Task
            Return SendFrameAsync(New Byte() {0, EmberMessage, EmberCommand, 1, &HC0, 1, 2, &H28, 2}.Concat(payload).ToArray)
        End Function

        Private Async Function SendFrameAsync(message As Byte()) As Task
            Dim crcValue = Crc(message, message.Length)
            Dim frame As New List(Of Byte) From {&HFE}
            For Each b In message.Concat({CByte(crcValue And &HFF), CByte(crcValue >> 8)})
                If b >= &HF8 Then frame.AddRange({CByte(&HFD), CByte(b Xor &H20)}) Else frame.Add(b)
            Next
            frame.Add(&HFF)
            Await _WriteLock.WaitAsync()
            Try
                Await _Write(frame.ToArray, 0, frame.Count, _Cancel.Token)
            Finally
                _WriteLock.Release()
            End Try
        End Function

        ''' <summary>CRC-CCITT (reflected polynomial 8408, starting at FFFF, complemented).</summary>
        Private Shared Function Crc(data As Byte(), length As Integer) As Integer
            Dim value = &HFFFF
            For i = 0 To length - 1
                value = value Xor data(i)
                For bit = 1 To 8
                    value = If((value And 1) <> 0, (value >> 1) Xor &H8408, value >> 1)
                Next
            Next
            Return (Not value) And &HFFFF
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Cancel.Cancel()
            _Connection?.Dispose()
        End Sub
    End Class
End Namespace

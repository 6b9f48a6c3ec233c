' Gives the command processor its three ways to receive commands (a TCP listener host, a UDP
' socket and a serial port) and the bookkeeping for commands it is running. PerformCommand and
' PerformMediaItemCommand both build a RunningCommandInfo and pass it to PerformCommandInternal.
' That method records it in the running lists, starts an Executioner on the thread pool and
' returns it at once. When the Executioner reports a status other than Executing or NotExecuted,
' ExecutionerStatusChangeHandler stamps the end time, writes a play log entry for media items and
' removes the entry. The running lists are changed through the application dispatcher when one
' exists, and under _RunningCommandsLock otherwise. TCP and UDP treat port zero as switched off.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports GaldeLio.MyriadCore6.Metrics
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Resources
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.SmoothStream6

Namespace Commands

    Partial Public Class Processor
        Inherits ProcessorBase

#Region "TCP"

        ''' <summary>
        ''' Declared WithEvents so the ClientConnected and ClientDisconnected handlers below attach
        ''' whenever a host is assigned; Nothing means no TCP listener is active.
        ''' </summary>
        Private WithEvents _TcpListenerHost As TCPListenerHost

        ''' <summary>
        ''' Returns True on every path that finishes. A port of zero still stops any earlier host
        ''' first, so TCP ends up switched off rather than left on the old port.
        ''' </summary>
        Public Function StartTcpListener(ByVal listenTCPPort As Integer, ByVal connectionTimeout As TimeSpan) As Boolean
            TrackEvent("StartTcpListener", GetPropertiesFromPairsArray("listenTcpPort", listenTCPPort.ToString))

            'Close any existing
            If Me._TcpListenerHost IsNot Nothing Then StopTcpListener()

            'Do not enable TCP if the TCP port is set to zero
            If listenTCPPort = 0 Then Return True

            'Start listener host
            Me._TcpListenerHost = New TCPListenerHost(listenTCPPort) With {.ConnectionTimeout = connectionTimeout, _
                                                                           .WelcomeMessage = "+Connected to " & My.Application.Info.ProductName & " v" & My.Application.Info.Version.ToString}
            Me._TcpListenerHost.Startup()

            Return True

        End Function

        Public Function StopTcpListener() As Boolean

            'Close any existing
            If Me._TcpListenerHost IsNot Nothing Then
                ' Shutdown is skipped for a host that already reports Stopped, but the field is
                ' cleared either way so the next StartTcpListener always builds a fresh host.
                If Me._TcpListenerHost.Status <> BackgroundWorkerStatus.Stopped Then Me._TcpListenerHost.Shutdown()
                Me._TcpListenerHost = Nothing
            End If

            Return True

        End Function

        ''' <summary>
        ''' Both handlers are empty, so client connects and disconnects change nothing in this
        ''' class.
        ''' </summary>
        Private Sub _TcpListenerHost_ClientConnected(sender As TCPListenerHost, e As TCPListenerHost.ClientConnectedEventArgs) Handles _TcpListenerHost.ClientConnected

        End Sub

        Private Sub _TcpListenerHost_ClientDisconnected(sender As TCPListenerHost, e As TCPListenerHost.ClientConnectedEventArgs) Handles _TcpListenerHost.ClientDisconnected

        End Sub

#End Region


#Region "UDP"

        ''' <summary>
        ''' The client and the cancellation source are created and torn down together; StopUdpClient
        ''' cancels the source before closing the client.
        ''' </summary>
        Private _UDPClient As System.Net.Sockets.UdpClient
        Private _UDPCancellationTokenSource As CancellationTokenSource

        ''' <summary>
        ''' Always returns True, even when creating or binding the socket fails; such failures are
        ''' only reported through ReportError with the port number.
        ''' </summary>
        Public Function StartUdpClient(ByVal udpPort As Integer) As Boolean
            TrackEvent("StartUdpClient", GetPropertiesFromPairsArray("listenUdpPort", udpPort.ToString))

            'Close any existing
            StopUdpClient()

            'Do not enable UDP if the port is set to zero
            If udpPort = 0 Then Return True

            'Create cancellation token source
            Me._UDPCancellationTokenSource = New CancellationTokenSource

            'Start listening for udp connections
            Try

                'UdpClient
                Me._UDPClient = New UdpClient(AddressFamily.InterNetwork) With {.ExclusiveAddressUse = False}
                ' Together with ExclusiveAddressUse = False, this lets other sockets that also
                ' allow address reuse bind the same UDP port.
                Me._UDPClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                ' IPAddress.Any binds every IPv4 interface on the machine, matching the
                ' InterNetwork address family above.
                Dim udpLocalEndpoint As IPEndPoint = New IPEndPoint(IPAddress.Any, udpPort)
                ' The receive loop only starts after a successful Bind and is not awaited, so this
                ' method returns while the loop runs with the token created above. If Bind throws,
                ' the new client stays in the field until the next StopUdpClient closes it.
                Me._UDPClient.Client.Bind(udpLocalEndpoint)

                'Listen to UDP asynchronously in background thread
                AcceptUdpConnectionsAsync(Me._UDPClient, Me._UDPCancellationTokenSource.Token)

            Catch ex As Exception
                ' The last argument passes False to ReportError, and the method carries on to
                ' return True.
                ___BRDebug.ReportError(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SettingUpCommandProcessorToListenForUdpMessagesOnPort0Text, udpPort.ToString), ex, False)
            End Try

            Return True

        End Function

        ''' <summary>
        ''' Safe to call when nothing is running, and StartUdpClient relies on this; both fields end
        ''' up Nothing.
        ''' </summary>
        Public Function StopUdpClient() As Boolean

            'Cancel any existing subscriptions to accepting connections
            'NB cancellation token must be cancelled before UDP socket disposed, or the exit cause of the AcceptUdpConnectionAsync task will be a socket
            'exception and disposed object error, rather than file cancelled
            If Me._UDPCancellationTokenSource IsNot Nothing Then
                ' Clearing the field means the next start creates a new source; a loop that is
                ' still running keeps the token it was given, which now reports cancellation.
                Me._UDPCancellationTokenSource.Cancel()
                Me._UDPCancellationTokenSource = Nothing
            End If

            'Close and dispose existing UDP connection if it has been created
            If Me._UDPClient IsNot Nothing Then
                ' Errors from Close or Dispose are swallowed, and the field is cleared afterwards
                ' either way, so a failed close never blocks a later restart.
                Try
                    Me._UDPClient.Close()
                    Me._UDPClient.Dispose()
                Catch ex As Exception
                    'no need report errors
                End Try
                Me._UDPClient = Nothing
            End If

            Return True

        End Function

#End Region


#Region "Serial COM port"

        ''' <summary>
        ''' WithEvents so _SerialPort_DataReceived is attached to each new port assigned here.
        ''' </summary>
        Private WithEvents _SerialPort As SerialPort
        ''' <summary>
        ''' StopSerialConnection clears this, so a partial line does not carry over into the next
        ''' connection.
        ''' </summary>
        Private _SerialBuffer As String = ""

        ''' <summary>
        ''' Returns False for an empty port name, for a name the port rejects, or when opening
        ''' fails. It returns True only once the port is open at a fixed 9600 baud, 8 data bits, no
        ''' parity, one stop bit and no handshake. The empty-name check comes before
        ''' StopSerialConnection, so an existing connection stays open in that case.
        ''' </summary>
        Public Function StartSerialConnection(ByVal portName As String) As Boolean

            ___BRDebug.EnterMethod2(DebugMode.Normal, "")

            TrackEvent("StartSerialConnection", GetPropertiesFromPairsArray("portName", portName))

            'Copy and adapted from dll test application frmSerialDialog.vb

            If String.IsNullOrEmpty(portName) Then
                ___BRDebug.ExitMethod("No portName")
                Return False
            End If

            'Shutdown any existing connection
            StopSerialConnection()

            Me._SerialPort = New System.IO.Ports.SerialPort()
            With Me._SerialPort
                ' A threshold of one byte raises DataReceived as soon as anything arrives, so
                ' commands often come in fragments and are joined up in _SerialBuffer.
                .ReceivedBytesThreshold = 1
                .BaudRate = 9600
                .Parity = IO.Ports.Parity.None
                .DataBits = 8
                .StopBits = IO.Ports.StopBits.One
                .ReadBufferSize = 4096
                .WriteBufferSize = 4096
                .Handshake = IO.Ports.Handshake.None

                ' If the name is rejected, the new unopened port remains in _SerialPort until the
                ' next StopSerialConnection disposes it.
                Try
                    'Specify the port
                    .PortName = portName
                Catch ex As Exception
                    ___BRDebug.ReportError(Nothing, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SettingCommandProcessorSerialPortToUse0Text, portName), ex, False, False)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                End Try

                ' ArgumentOutOfRangeException is derived from ArgumentException, so it has to be
                ' caught first. Otherwise bad settings would be reported as a port that cannot be
                ' found.
                Try
                    'Open the port
                    .Open()
                Catch ex As UnauthorizedAccessException
                    ___BRDebug.ReportError(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.OpeningCommandProcessorSerialPortBecauseConnectionAlreadyInUseByAnotherApplicationText, ex, False, False)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                Catch ex As ArgumentOutOfRangeException
                    ___BRDebug.ReportError(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.OpeningCommandProcessorSerialPortBecauseConfigurationNotValidText, ex, False, False)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                Catch ex As ArgumentException
                    ___BRDebug.ReportError(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.OpeningCommandProcessorSerialPortBecauseComPortSpecifiedCannotBeFoundText, ex, False, False)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                Catch ex As Exception
                    'Handle general exception
                    ___BRDebug.ReportError(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.OpeningCommandProcessorSerialPortText, ex, False, True)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                End Try

            End With

            ___BRDebug.ExitMethod("Success")
            Return True

        End Function

        ''' <summary>
        ''' Closes and disposes the port, ignoring any errors. The buffer is reset even when no port
        ''' exists.
        ''' </summary>
        Public Sub StopSerialConnection()

            'Terminate connection
            If Me._SerialPort IsNot Nothing Then
                Try
                    If Me._SerialPort.IsOpen Then Me._SerialPort.Close()
                    Me._SerialPort.Dispose()
                Catch ex As Exception
                    'Report no errors
                End Try
                Try
                    Me._SerialPort = Nothing
                Catch ex As Exception
                    'Report no errors
                End Try
            End If
            Me._SerialBuffer = ""


        End Sub

        ''' <summary>
        ''' Splits incoming text into carriage-return-terminated lines and keeps any unfinished tail
        ''' for the next event. For example, receiving "play 1" &amp; vbCrLf &amp; "st" becomes
        ''' "play 1" &amp; vbCr &amp; "st". "play 1" is taken as a line, and "st" waits in the
        ''' buffer.
        ''' </summary>
        Private Sub _SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles _SerialPort.DataReceived

            Dim strTemp As String = _SerialPort.ReadExisting()

            strTemp = Replace(strTemp, Chr(&H15), "", 1, -1)
            ' CRLF is collapsed before lone LF is converted. Converting LF first would turn each
            ' CRLF into two CRs and produce an extra blank line.
            strTemp = Replace(strTemp, vbCrLf, vbCr, 1, -1)
            strTemp = Replace(strTemp, vbLf, vbCr, 1, -1)

            Me._SerialBuffer &= strTemp

            Dim validLines As New List(Of String)

            Dim lineEndPos As Integer = Me._SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
            While lineEndPos >= 0

                Dim line As String = Me._SerialBuffer.Substring(0, lineEndPos)
                Me._SerialBuffer = Me._SerialBuffer.Substring(lineEndPos + 1)
                ' Blank lines from back-to-back terminators fail this non-empty test and are
                ' dropped.
                If line > "" Then

                    ' A "?" or "help" line, in any letter case, is answered straight away on the
                    ' same port and is not passed on as a command.
                    If line.ToLower = "?" OrElse line.ToLower = "help" Then
                        _SerialPort.WriteLine(GetAvailableCommandsText())
                    Else
                        validLines.Add(line)
                    End If

                End If

                lineEndPos = Me._SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
            End While

            ' All complete lines from this event are sent as one multi-line batch. For example,
            ' "a" & vbCr & "b" & vbCr is sent as "a" & vbCrLf & "b". Nothing is sent when only
            ' help requests or blank lines arrived.
            If validLines.Count > 0 Then DoSerialCommandAsync(_SerialPort, String.Join(vbCrLf, validLines))

        End Sub

#End Region

#Region "Running commands and progress"

        ''' <summary>
        ''' Holds every command started through PerformCommandInternal until its Executioner
        ''' finishes.
        ''' </summary>
        Private ReadOnly _RunningCommands As New ObservableCollection(Of RunningCommandInfo)
        ''' <summary>
        ''' Holds the subset shown to the user: commands with a caption or with more than one line
        ''' of text.
        ''' </summary>
        Private ReadOnly _VisibleRunningCommands As New ObservableCollection(Of RunningCommandInfo)
        ''' <summary>
        ''' Used only when there is no dispatcher. With a dispatcher, changes to both lists are run
        ''' on the dispatcher thread instead.
        ''' </summary>
        Private ReadOnly _RunningCommandsLock As New Object

        ''' <summary>
        ''' Raises the thread pool's minimum worker thread count to a value read from the registry,
        ''' 12 if unset. It never lowers it and leaves the completion port minimum as it was. For
        ''' example, a current minimum of 8 with no registry value gives SetMinThreads(12, current
        ''' completion port count); a registry value of 0 disables the change.
        ''' </summary>
        Public Sub New()
            MyBase.New

            'Get minimum thread number for thread pool and increase if required
            'From testing with CommandProcessor tests OT-183, optimal minimum number for dev machine is 16 threads (on 4 core hyperthreaded core)
            'Despite being CPU bound, we are running into blocking operations (such as DB inserts), which are responsible we think for needing
            'additional threads to complete.

            Dim workerThreads As Integer
            Dim completionPortThreads As Integer

            System.Threading.ThreadPool.GetMinThreads(workerThreads, completionPortThreads)

            Dim miminumWorkerThreads As Integer
            miminumWorkerThreads = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, _
                                                        "SOFTWARE\GaldeLio", _
                                                        "MyriadPlayout.ThreadPool.MinimumWorkerThreads", _
                                                        12)

            If miminumWorkerThreads > 0 And workerThreads < miminumWorkerThreads Then

                System.Threading.ThreadPool.SetMinThreads(miminumWorkerThreads, completionPortThreads)

            End If

        End Sub

        ''' <summary>
        ''' The collection the UI binds to; changes reach it on the dispatcher thread whenever a
        ''' dispatcher exists.
        ''' </summary>
        Public ReadOnly Property VisibleRunningCommands() As ObservableCollection(Of RunningCommandInfo)
            Get
                Return _VisibleRunningCommands
            End Get
        End Property

        ''' <summary>
        ''' Any status other than Executing or NotExecuted is treated as the end of execution. The
        ''' entry is found by Executioner reference under the lock. Any exception after that point
        ''' is swallowed, so a failure here never reaches the Executioner raising the event.
        ''' </summary>
        Private Sub ExecutionerStatusChangeHandler(sender As Executioner, e As ExecutionerBase.StatusEventArgs)

            'Handle removing execution from list
            Select Case e.Status
                Case ExecutionerBase.StatusEnum.Executing, _
                     ExecutionerBase.StatusEnum.NotExecuted
                    Exit Sub
            End Select

            Dim commandToFind As Executioner = sender
            Dim commandInfo As RunningCommandInfo
            SyncLock Me._RunningCommandsLock
                commandInfo = (From c In Me._RunningCommands
                               Where c.Executioner Is commandToFind
                               ).FirstOrDefault
            End SyncLock
            ' No match means the command was never tracked or an earlier final status already
            ' removed it, so a repeated final status does nothing.
            If commandInfo Is Nothing Then Exit Sub

            Try

                'Check Start and execution ended
                With commandInfo
                    ' PerformCommandInternal always sets a start time, so this default-date check
                    ' is only a fallback that keeps the duration from being measured against
                    ' Date.MinValue.
                    If .StartDateTimeUtc = Nothing Then
                        .StartDateTimeUtc = Date.UtcNow
                    End If
                    .EndDateTimeUtc = Date.UtcNow


                    'Add to in memory playlog (AFTER execution ended to ensure accurate end date)
                    If commandInfo.MediaItem IsNot Nothing AndAlso My.Application.MediaEngine IsNot Nothing Then
                        ' The duration is end minus start. For example, a start of 10:00:00 and an
                        ' end of 10:03:30 record 3 minutes 30 seconds.
                        Dim playLogItem As New MyriadMediaEngineCore6.PlayHistory.PlayLogItem(.MediaItem) With {.StartDateTimeUtc = commandInfo.StartDateTimeUtc, _
                                                                                                             .EndDateTimeUtc = commandInfo.EndDateTimeUtc, _
                                                                                                             .PlayedDuration = commandInfo.EndDateTimeUtc - commandInfo.StartDateTimeUtc}

                        ' Only commands that came from a log carry their source reference into the
                        ' play log as the log reference.
                        If commandInfo.Source = CommandSourceEnum.Log Then
                            playLogItem.LogReference = commandInfo.SourceReference
                        End If
                        playLogItem.ContentType = MyriadCore6.MediaContentTypesEnum.NotSpecified ' Adding to log manually as have not been played, added manually

                        My.Application.MediaEngine.AddLocalPlayLog(playLogItem)

                    End If

                End With

                ' Invoke is synchronous, so removal has finished before the handler returns.
                ' HasVisibleRunningCommands is only raised when the entry really was in the
                ' visible list.
                If My.Application?.Dispatcher Is Nothing Then
                    SyncLock Me._RunningCommandsLock
                        Me._RunningCommands.Remove(commandInfo)
                        If Me.VisibleRunningCommands.Remove(commandInfo) Then Me.NotifyPropertyChanged("HasVisibleRunningCommands")
                    End SyncLock

                Else
                    My.Application.Dispatcher.Invoke(
                        Sub()
                            Me._RunningCommands.Remove(commandInfo)
                            If Me.VisibleRunningCommands.Remove(commandInfo) Then Me.NotifyPropertyChanged("HasVisibleRunningCommands")
                        End Sub)
                End If

            Catch ex As Exception
                'Do not report errors
            End Try

        End Sub

        ''' <summary>
        ''' Computed from the visible list each time it is read; the add and remove code raise its
        ''' change notification.
        ''' </summary>
        Public ReadOnly Property HasVisibleRunningCommands As Boolean
            Get
                Return Me._VisibleRunningCommands.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Blank text returns an Executioner that is already Completed with Success; it is not
        ''' tracked and no task is started. Other text is marked visible when it has a caption or
        ''' splits into more than one line. For example, "A" &amp; vbCrLf &amp; "B" becomes "A"
        ''' &amp; vbLf &amp; "B", which gives two parts. A trailing line break alone also gives two
        ''' parts, "A" and "".
        ''' </summary>
        Protected Overrides Function PerformCommand(ByVal commandText As String, ByVal commandCaption As String, ByVal source As CommandSourceEnum, ByVal sourceReference As Integer) As ExecutionerBase
            ___BRDebug.EnterMethod2(DebugMode.Detail, $"commandText: {If(commandText, "")}, commandCaption:{If(commandCaption, "")}, source:{source.ToString}, sourceReference:{sourceReference.ToString} ")

            If String.IsNullOrWhiteSpace(commandText) Then

                Dim emptyExecutioner As New Executioner(Me) With {.Result = New PerformResult(PerformResult.ResultEnum.Success), .Status = ExecutionerBase.StatusEnum.Completed}
                ___BRDebug.ExitMethod2(DebugMode.Detail, "Returning completed empty Executioner")
                Return emptyExecutioner

            End If

            'Create RunningCommandInfo to represent this command
            Dim newCommandInfo As New RunningCommandInfo
            Dim addToVisibleList As Boolean
            If commandCaption > "" OrElse Split(commandText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf).Count > 1 Then addToVisibleList = True


            newCommandInfo.CommandText = commandText
            newCommandInfo.CommandCaption = commandCaption
            newCommandInfo.Source = source
            newCommandInfo.SourceReference = sourceReference

            Dim r = PerformCommandInternal(newCommandInfo, addToVisibleList)
            ___BRDebug.ExitMethod2(DebugMode.Detail, "")
            Return r


        End Function

        ''' <summary>
        ''' Records the start time and adds the entry to the running lists. It then creates the
        ''' Executioner, attaches the status handler and only then starts execution on the thread
        ''' pool, so no status change can be missed. The Executioner is returned while it may still
        ''' be running.
        ''' </summary>
        Private Function PerformCommandInternal(newCommandInfo As RunningCommandInfo, ByVal addToVisible As Boolean) As ExecutionerBase
            ___BRDebug.EnterMethod2(DebugMode.Detail, "")

            'Add to list of running commands
            Dim commandInfo As RunningCommandInfo = newCommandInfo

            commandInfo.StartDateTimeUtc = Date.UtcNow

            ' A failure while adding to the lists is swallowed and the command still runs; its
            ' final status then finds no entry and does nothing.
            Try

                If My.Application?.Dispatcher Is Nothing Then

                    ___BRDebug.Append("Adding to UI (direct)", DebugMode.Detail, DebugIndent.None)

                    SyncLock Me._RunningCommandsLock
                        Me._RunningCommands.Add(newCommandInfo)
                        If addToVisible Then
                            Me.VisibleRunningCommands.Add(newCommandInfo)
                            Me.NotifyPropertyChanged("HasVisibleRunningCommands")
                        End If
                    End SyncLock

                Else

                    ___BRDebug.Append("Adding to UI (via dispatcher)", DebugMode.Detail, DebugIndent.None)

                    My.Application.Dispatcher.Invoke(
                    Sub()
                        Me._RunningCommands.Add(newCommandInfo)
                        If addToVisible Then
                            Me.VisibleRunningCommands.Add(newCommandInfo)
                            Me.NotifyPropertyChanged("HasVisibleRunningCommands")
                        End If
                    End Sub)
                End If

            Catch ex As Exception

            End Try


            ' Assigned after the entry is listed. The handler's reference lookup can only match
            ' once this is set, which is before any status change is possible.
            commandInfo.Executioner = New Executioner(Me)

            AddHandler commandInfo.Executioner.StatusChanged, AddressOf Me.ExecutionerStatusChangeHandler

            'Actually do the do
            ___BRDebug.Append("Creating internal command task", DebugMode.Detail, DebugIndent.None)
            ' The task is not kept or awaited; callers follow progress through the returned
            ' Executioner's Status and Result.
            Task.Run(
                Function()
                    Return commandInfo.Executioner.Execute(commandInfo.CommandText, commandInfo.CommandCaption, commandInfo.Source, commandInfo.SourceReference)
                End Function)

            ___BRDebug.ExitMethod2(DebugMode.Detail, "")
            Return commandInfo.Executioner


        End Function


        ''' <summary>
        ''' Works like PerformCommand, but the MediaItem is stored on the entry so that
        ''' ExecutionerStatusChangeHandler writes a play log entry when it finishes. A Nothing item
        ''' or blank command text returns an already completed Executioner.
        ''' </summary>
        Public Overrides Function PerformMediaItemCommand(item As MyriadMediaEngineCore6.MediaItem, ByVal source As ProcessorBase.CommandSourceEnum, ByVal sourceReference As Integer) As ExecutionerBase
            ___BRDebug.EnterMethod2(DebugMode.Detail, $"commandText: {If(item?.ToString, "")}, source:{source.ToString}, sourceReference:{sourceReference.ToString} ")

            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.CommandText) Then
                Dim emptyExecutioner As New Executioner(Me) With {.Result = New PerformResult(PerformResult.ResultEnum.Success), .Status = ExecutionerBase.StatusEnum.Completed}
                ___BRDebug.ExitMethod2(DebugMode.Detail, "Returning completed empty Executioner")
                Return emptyExecutioner
            End If

            'Create RunningCommandInfo to represent this command
            Dim newCommandInfo As New RunningCommandInfo
            Dim addToVisibleList As Boolean
            With newCommandInfo
                .CommandCaption = "Media " & item.MediaId
                .CommandText = item.CommandText
                .MediaItem = item
                ' The caption always starts with "Media ", so it is never empty and media commands
                ' are always added to the visible list.
                If .CommandCaption > "" OrElse Split(.CommandText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf).Count > 1 Then addToVisibleList = True

                .Source = source
                .SourceReference = sourceReference
            End With

            Dim r = PerformCommandInternal(newCommandInfo, addToVisibleList)
            ___BRDebug.ExitMethod2(DebugMode.Detail, "")
            Return r

        End Function

#End Region

        ''' <summary>
        ''' Returns -1 for no station. For example, "3" returns 3. A blank or non-numeric value
        ''' returns -1, or, when returnFirstOpenIfNotSpecified is True, the key of the first active
        ''' station as enumerated, if any. A numeric value too large for an Integer throws on
        ''' conversion, which the Catch turns into -1. An explicit id is not checked against the
        ''' active stations.
        ''' </summary>
        Public Shared Function GetStationId(parameterValue As String, returnFirstOpenIfNotSpecified As Boolean) As Integer
            'Allow blank entry to be the open playout
            Dim stationId As Integer = -1

            Try
                If parameterValue > "" AndAlso IsNumeric(parameterValue) Then stationId = Val(parameterValue)
            Catch ex As Exception
                'ignore - try to return stationId = -1 instead
            End Try

            If stationId = -1 AndAlso Not returnFirstOpenIfNotSpecified Then
                Return stationId
            Else
                If stationId = -1 AndAlso My.Application.ActiveStations.Count > 0 Then stationId = My.Application.ActiveStations.FirstOrDefault.Key

                Return stationId
            End If

        End Function

        ''' <summary>
        ''' Returns Nothing when no id could be resolved or when the id is not among the active
        ''' stations.
        ''' </summary>
        Public Shared Function GetActiveStation(parameterValue As String) As ActiveStationInfo
            Dim stationId As Integer = GetStationId(parameterValue, True)

            Dim activeStation As ActiveStationInfo = Nothing
            If Not My.Application.ActiveStations.TryGetValue(stationId, activeStation) Then
                Return Nothing
            Else
                Return activeStation
            End If

        End Function


        ''' <summary>
        ''' Returns the ids of enabled stations joined with commas, such as "1,3". If stations exist
        ''' but none are enabled, the result is an empty string rather than the none text.
        ''' </summary>
        Public Function GetValidStationIdsString() As String
            If My.Application.MyriadDatabase Is Nothing Then Return Localisation.My.Resources.GeneralResources.NoneWithBracketsText
            If My.Application.MyriadDatabase.Stations.Count = 0 Then Return Localisation.My.Resources.GeneralResources.NoneWithBracketsText

            Return String.Join(",", My.Application.MyriadDatabase.Stations.Values.Where(Function(s) s.IsEnabled).Select(Function(s) s.StationId))

        End Function


    End Class


End Namespace

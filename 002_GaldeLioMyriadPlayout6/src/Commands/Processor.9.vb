Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayout6.My.Resources

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Sends data to another machine or fetches data over HTTP, depending on the verb: TCP or UDP
    ''' messages to an address and port, a command line to port 6950, or a URL download to a string
    ''' or a file.
    ''' </summary>
    Public Overrides Function HandleRemoteCommand(objectVerb As String, parametersArray() As String) As PerformResult
        DebugWriteMethod()

        If String.IsNullOrWhiteSpace(objectVerb) Then
            DebugWriteExit("failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
        End If

        'specific commands:
        Dim commandType As RemoteCommandTypeEnum = Nothing
        ' As in the other handlers, a verb that fails to parse leaves commandType at zero; it
        ' reaches Case Else only when no case below has that value.
        [Enum].TryParse(objectVerb, True, commandType)
        ' Every remote verb needs at least one parameter, so this guard covers them all; each case
        ' then checks for its own minimum count.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            DebugWriteExit("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.GeneralResources.NoParametersText)
        End If

        Select Case commandType

            Case RemoteCommandTypeEnum.SendTcp
                ' SendTcp expects, in order, an address, a port and a URL-encoded message.
                If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                    DebugWriteExit("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredIpaddressIpportEncodedmessageText)
                End If

                Dim ipAddress As String = parametersArray(0)
                ' Val reads only the leading number, so "8080" and "8080x" both give 8080, while
                ' "abc" gives 0 and is then rejected by the range check.
                Dim ipPort As Integer = Val(parametersArray(1))
                Dim message As String = parametersArray(2)

                If String.IsNullOrWhiteSpace(ipAddress) Then
                    DebugWriteExit("failed, no address")
                    Return New PerformResult(PerformResult.ResultEnum.NoIpAddress, CommandResources.RemoteIpAddressWasNotSpecifiedText)
                End If
                ' 1 to 65535 is the usable TCP/UDP port range, so a port that parsed as 0 does not
                ' get through.
                If Not IsInRange(ipPort, 1, 65535) Then
                    DebugWriteExit("failed, invalid port")
                    Return New PerformResult(PerformResult.ResultEnum.NoIpAddress, CommandResources.RemoteIpPortInvalidText)
                End If
                'parser:
                If message > "" Then
                    Try
                        ' URL decoding lets control characters be passed as text:
                        ' "PLAY%20NOW%0D%0A" becomes "PLAY NOW" followed by CR LF, and "+" becomes
                        ' a space. If decoding throws, the error is reported and the raw text is
                        ' sent.
                        message = System.Net.WebUtility.UrlDecode(message)
                    Catch ex As Exception
                        ReportError("decoding the remote TCP message string to send", ex)
                    End Try
                End If

                ' The sender logs in detail only when the processor's DebugMode is General.
                Dim sender As New TCPConnectionMessageSender(DebugMode = DebugModeEnum.General)
                Try
                    With sender
                        ' With an empty terminator the decoded message goes out unchanged, so any
                        ' line ending the receiver needs must already be in the encoded message.
                        .TcpConnection.MessageTerminator = "" 'no terminator on these.
                        ' The send may take up to 30 seconds before it is treated as failed; the
                        ' result message names the address and port either way.
                        If .SendMessage(ipAddress, ipPort, message, TimeSpan.FromSeconds(30), True) Then
                            DebugWriteExit("success")
                            Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(CommandResources.RemoteSentMessageTo01Text, ipAddress, ipPort))
                        Else
                            DebugWriteExit("failed")
                            Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, String.Format(CommandResources.RemoteFailedSendMessageTo01Text, ipAddress, ipPort))
                        End If
                    End With
                Catch ex As Exception
                    DebugWriteExit("Failed (exception): " & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, ex.Message)
                Finally
                    sender.Shutdown()
                    sender = Nothing
                End Try

            Case RemoteCommandTypeEnum.SendUdp
                If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                    DebugWriteExit("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredIpaddressIpportEncodedmessageText)
                End If

                Dim ipAddress As String = parametersArray(0)
                Dim ipPort As Integer = Val(parametersArray(1))
                Dim message As String = parametersArray(2)

                If String.IsNullOrWhiteSpace(ipAddress) Then
                    DebugWriteExit("failed, no address")
                    Return New PerformResult(PerformResult.ResultEnum.NoIpAddress, CommandResources.RemoteIpAddressWasNotSpecifiedText)
                End If
                If Not IsInRange(ipPort, 1, 65535) Then
                    DebugWriteExit("failed, invalid port")
                    Return New PerformResult(PerformResult.ResultEnum.NoIpAddress, CommandResources.RemoteIpPortInvalidText)
                End If
                'parser:
                If message > "" Then
                    Try
                        message = System.Net.WebUtility.UrlDecode(message)
                    Catch ex As Exception
                        ReportError("decoding the remote udp message string to send", ex)
                    End Try
                End If

                ' The outer Try also catches failures from creating the UdpClient or setting its
                ' socket options, which happen before the inner Try.
                Try
                    Dim sender As New Net.Sockets.UdpClient
                    ' Address reuse is switched on before binding so that this socket can share
                    ' the local port with other sockets already bound to it.
                    sender.ExclusiveAddressUse = False
                    sender.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, True)
                    Try
                        ' Address 0 is IPAddress.Any, so the socket binds to every local interface
                        ' on the same port number as the destination; if binding fails, the
                        ' exception is recorded and the send still goes ahead.
                        Dim senderEndpoint As New Net.IPEndPoint(0L, ipPort)
                        sender.Client.Bind(senderEndpoint)
                    Catch ex As Exception
                        AppendException(ex)
                    End Try
                    Try
                        With sender

                            ' ASCII encoding turns each character outside 7-bit ASCII into "?", so
                            ' the datagram carries only ASCII bytes.
                            Dim byteMessage As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
                            ' Send returns the number of bytes sent, and the success message
                            ' reports it: a 12-character message reports 12.
                            Dim success As Integer = .Send(byteMessage, byteMessage.Length, ipAddress, ipPort)
                            If success >= 0 Then
                                DebugWriteExit("success")
                                Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(CommandResources.RemoteSentMessage0To12Text, success, ipAddress, ipPort))
                            Else
                                DebugWriteExit("failed")
                                Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, String.Format(CommandResources.RemoteFailedSendMessageTo01Text, ipAddress, ipPort))
                            End If
                        End With
                    Catch ex As Exception
                        DebugWriteExit("Failed (exception): " & ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, ex.Message)
                    Finally
                        sender.Close()
                        sender = Nothing
                    End Try
                Catch ex As Exception
                    DebugWriteExit("Failed (exception): " & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, ex.Message)
                End Try

            ' SendCommand expects an address and a URL-encoded command line; the port is fixed at
            ' 6950.
            Case RemoteCommandTypeEnum.SendCommand
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    DebugWriteExit("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredIpaddressEncodedcommandText)
                End If

                Dim ipAddress As String = parametersArray(0)
                Dim remoteCommand As String = parametersArray(1)
                Dim remotePort As Integer = 6950

                'parser:
                If remoteCommand > "" Then
                    Try
                        remoteCommand = System.Net.WebUtility.UrlDecode(remoteCommand)
                    Catch ex As Exception
                        ReportError("decoding the remote command string to send", ex)
                    End Try
                End If
                ' A Nothing parameter becomes an empty command, so the line below still sends a
                ' bare CR LF.
                If remoteCommand Is Nothing Then
                    remoteCommand = ""
                End If
                ' CR LF is appended only when missing, so "STATUS" is sent as "STATUS" plus CR LF,
                ' while "STATUS%0D%0A" already ends with it after decoding and is not doubled.
                If remoteCommand.EndsWith(vbCrLf) = False Then
                    remoteCommand &= vbCrLf
                End If

                Dim sender As New TCPConnectionMessageSender(DebugMode = DebugModeEnum.General)
                Try
                    With sender
                        .TcpConnection.MessageTerminator = "" 'no terminator on these, we do carriage return, line feed terminator manually
                        If .SendMessage(ipAddress, remotePort, remoteCommand, TimeSpan.FromSeconds(30), True) Then
                            DebugWriteExit("success")
                            Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(CommandResources.RemoteSentMessageTo01Text, ipAddress, remotePort))
                        Else
                            DebugWriteExit("failed")
                            Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, String.Format(CommandResources.RemoteFailedSendMessageTo01Text, ipAddress, remotePort))
                        End If
                    End With
                Catch ex As Exception
                    DebugWriteExit("Failed (exception): " & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, ex.Message)
                Finally
                    sender.Shutdown()
                    sender = Nothing
                End Try

            Case RemoteCommandTypeEnum.GetHttp
                ' GetHttp needs only the URL in the first parameter, and it must not be blank.
                If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                    DebugWriteExit("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredUrlText)
                End If

                Dim url As String = parametersArray(0)

                If String.IsNullOrWhiteSpace(url) Then
                    DebugWriteExit("failed, no url")
                    Return New PerformResult(PerformResult.ResultEnum.NoIpAddress, CommandResources.RemoteUrlWasNotSpecifiedText)
                End If

                ' The Using block disposes the WebClient on every path; the downloaded body comes
                ' back as the result's third value, with a message naming the URL.
                Using client = New System.Net.WebClient()
                    Try
                        Dim downloadedResult As String = client.DownloadString(url)

                        DebugWriteExit("success")
                        Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(CommandResources.RemoteRequestedUrl0Text, url), downloadedResult)
                    Catch ex As Exception
                        DebugWriteExit("Failed (exception): " & ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, ex.Message)
                    End Try
                End Using

            Case RemoteCommandTypeEnum.GetContentDownload
                ' GetContentDownload expects a URL and a local file name, then an optional
                ' username and password.
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    DebugWriteExit("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredUrlFilenameUsernameOptionalPasswordOptionalText)
                End If

                Dim url As String = parametersArray(0)
                Dim filename As String = parametersArray(1)

                If String.IsNullOrWhiteSpace(url) Then
                    DebugWriteExit("failed, no url")
                    Return New PerformResult(PerformResult.ResultEnum.NoIpAddress, CommandResources.RemoteUrlWasNotSpecifiedText)
                End If

                Using client = New System.Net.WebClient()
                    Try
                        ' Credentials are set only when four or more parameters are given and at
                        ' least one of the two is not blank; with three parameters the third is
                        ' ignored.
                        If parametersArray.Count >= 4 Then
                            Dim username As String = parametersArray(2)
                            Dim password As String = parametersArray(3)
                            If Not String.IsNullOrWhiteSpace(username) OrElse Not String.IsNullOrWhiteSpace(password) Then
                                client.Credentials = New System.Net.NetworkCredential(username, password)
                            End If
                        End If

                        ' DownloadFile writes the response to the given file name, and any error
                        ' becomes a FailedUnknown result carrying the exception message.
                        client.DownloadFile(url, filename)

                        DebugWriteExit("success")
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Catch ex As Exception
                        DebugWriteExit("Failed (exception): " & ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.FailedUnknown, ex.Message)
                    End Try
                End Using

            ' Reached by any verb value without a case above; the verb text is echoed in the
            ' InvalidVerb message.
            Case Else
                DebugWriteExit("failed, unknown command")
                Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

        End Select

    End Function

End Class
End Namespace

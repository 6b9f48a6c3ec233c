Imports GaldeLio.MyriadCore6.Collections
Imports GaldeLio.MyriadCore6.Validation
Imports GaldeLio.MyriadDatabaseCore6.Entity
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Devices
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Playout.Devices
Imports GaldeLio.MyriadPlayoutCore6.Playout.Layout
Imports GaldeLio.MyriadPlayoutCore6.Playout.Settings
Imports GaldeLio.MyriadPlayoutCore6.Playout.Workers.EventScheduler
Imports GaldeLio.MyriadPlayoutCore6.Types
Imports ScheduledEvent = GaldeLio.MyriadDatabaseCore6.Entity.ScheduledEvent

Namespace Commands

Partial Public Class Processor
    Inherits GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase

    ''' <summary>
    ''' Listens on the given UDP client in a loop, decoding each received datagram as ASCII text and
    ''' handing any non-empty result to PerformCommandAsync as a UDP-sourced command.
    ''' </summary>
    Private Async Sub AcceptUdpConnectionsAsync(client As System.Net.Sockets.UdpClient, ct As Threading.CancellationToken)

        ' Cancellation is checked only between datagrams, because the receive call itself is not
        ' given the token.
        Do Until ct.IsCancellationRequested

            Try

                Dim result = Await client.ReceiveAsync

                Dim cmd = System.Text.Encoding.ASCII.GetString(result.Buffer)

                ' The command call is not awaited, so the next receive starts while earlier
                ' commands may still be running.
                If cmd > "" Then PerformCommandAsync(cmd, "", GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase.CommandSourceEnum.Udp, 0)

            Catch ex As Exception

            End Try

        Loop

    End Sub

End Class

End Namespace

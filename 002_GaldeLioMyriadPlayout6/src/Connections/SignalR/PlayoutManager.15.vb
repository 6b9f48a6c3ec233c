' Lets a connected hub client work with the selected station's local split player and with a
' remote media engine's encoders. It can read the split player's upcoming advert breaks, join or
' leave that station's split player SignalR group, and ask for encoder state. Every method checks
' IsAuthenticated first and returns a failure result object instead of throwing. The start and
' stop methods both build the group name from GetSelectedStationId through
' SharedFn.GetSplitPlayerGroupName, so a stop from the same connection leaves the group a start
' joined. EnterMethod and ExitMethod bracket the logging in all methods except the break reader.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Connections.SignalR
Imports GaldeLio.Encoder1.Core.Encoder
Imports GaldeLio.Encoder1.Core.EventArgs
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6.Grids
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayout6.Commands
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Encoders
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Studios
Imports GaldeLio.MyriadPlayoutCore6.Useradmin
Imports GaldeLio.Publishing6
Imports GaldeLio.SmoothStream6.Schedule
Imports Microsoft.AspNet.SignalR.Hubs

Namespace Connections.SignalR
    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager

#Region "LocalSplitPlayer Hub client methods"

        ''' <summary>
        ''' Checks run in a fixed order: authentication, open database, selected station, then a
        ''' split player on that station. Each failing check returns its own FailMessage. On success
        ''' the result holds the breaks at or after the current break time, in ascending
        ''' ReferenceDateTimeUtc order.
        ''' </summary>
        Public Async Function ReadCurrentSplitPlayerBreaks() As Task(Of ObjectResult(Of List(Of AdvertBreak))) Implements IPlayoutManager.ReadCurrentSplitPlayerBreaks
            If Not IsAuthenticated() Then Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = Localisation.My.Resources.GeneralResources.NotAuthenticatedText}
            If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = DatabaseResources.NoDatabaseOpenText}

            Dim selectedStation As ActiveStationInfo = GetSelectedStation()
            If selectedStation Is Nothing Then Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = DatabaseResources.StationNotOpenText}

            With selectedStation
                If .LocalSplitPlayer Is Nothing Then
                    Await Task.CompletedTask
                    Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotConnectedToCompatibleSplitPlayerText}
                End If

                With .LocalSplitPlayer
                    Dim currentAdvertBreakDateTimeUtc As DateTime = .CurrentAdvertBreakDateTimeUtc

                    ' For example, with no break playing at 14:25 UTC, the cutoff becomes 14:00
                    ' UTC today. Breaks from earlier in this hour are then still returned.
                    If currentAdvertBreakDateTimeUtc <= DateTime.MinValue Then
                        ' No break is playing. Use the start of the current hour.
                        currentAdvertBreakDateTimeUtc = DateTime.UtcNow.Date.AddHours(DateTime.UtcNow.Hour)
                    End If

                    Dim allResults As List(Of AdvertBreak) = .GetAdvertBreaks()

                    ' Only Nothing is a failure here. An empty list passes through and gives a
                    ' successful result with no breaks.
                    If allResults Is Nothing Then
                        Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoBreaksFoundText}
                    Else
                        ' The comparison includes the cutoff, so a break whose reference time
                        ' equals the current break time is returned too.
                        Dim results As IEnumerable(Of AdvertBreak) = allResults.Where(Function(b As AdvertBreak)
                                                                                          Return b.ReferenceDateTimeUtc >= currentAdvertBreakDateTimeUtc
                                                                                      End Function)

                        Return New ObjectResult(Of List(Of AdvertBreak))(results.OrderBy(Function(b As AdvertBreak) b.ReferenceDateTimeUtc).ToList)
                    End If
                End With
            End With
        End Function

        ''' <summary>
        ''' Adds the caller's connection to the split player group of the selected station, so
        ''' messages sent to that group reach this client.
        ''' </summary>
        Public Async Function SplitPlayerStartEvents() As Task(Of BooleanResult) Implements IPlayoutManager.SplitPlayerStartEvents
            EnterMethod()

            If Not IsAuthenticated() Then
                ExitMethod(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
                Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim selectedStationId As Integer = GetSelectedStationId()

            AppendDebug($"Resolved SelectedStationId: '{selectedStationId}'")

            Dim selectedStation As ActiveStationInfo = Nothing

            ' A negative id falls back to the first active station. If no stations are active,
            ' selectedStation stays Nothing and the check below returns a failure.
            If selectedStationId < 0 Then
                selectedStation = My.Application.ActiveStations.Values.FirstOrDefault
            ElseIf Not My.Application.ActiveStations.TryGetValue(selectedStationId, selectedStation) Then
                ExitMethod(DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationNotFound0Text, selectedStationId))
            End If

            If selectedStation Is Nothing Then
                ExitMethod("Station not opened")
                Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.Station0NotOpenedText, selectedStationId))
            End If

            AppendDebug($"Resolved Station :{selectedStation.ToString}")

            Try
                ' Group membership is tied to Context.ConnectionId. A client that reconnects with
                ' a new connection id has to call this again to receive the group's messages.
                Await Me.Groups.Add(Me.Context.ConnectionId, SharedFn.GetSplitPlayerGroupName(selectedStationId))
                ExitMethod()
                Return New BooleanResult(True)
            Catch ex As Exception
                ExitMethod($"Failed {ex.Message}")
                ' Exceptions from the group add are turned into a failed result carrying the
                ' exception, so the hub call itself does not fault.
                Return New BooleanResult(False, ex)
            End Try
        End Function

        ''' <summary>
        ''' Unlike the start method, this does not check that a station is open. It removes the
        ''' connection from whatever group name the resolved id produces.
        ''' </summary>
        Public Async Function SplitPlayerStopEvents() As Task(Of BooleanResult) Implements IPlayoutManager.SplitPlayerStopEvents
            EnterMethod()

            If Not IsAuthenticated() Then
                ExitMethod(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
                Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim selectedStationId As Integer = GetSelectedStationId()

            AppendDebug($"Resolved SelectedStationId: '{selectedStationId}'")

            Try
                Await Me.Groups.Remove(Me.Context.ConnectionId, SharedFn.GetSplitPlayerGroupName(selectedStationId))
                ExitMethod()
                Return New BooleanResult(True)
            Catch ex As Exception
                ExitMethod($"Failed {ex.Message}")
                Return New BooleanResult(False, ex)
            End Try
        End Function

#End Region

#Region "IMediaEngineList methods"
        ''' <summary>
        ''' Only a media engine of the Remote player type can report encoder state. Any other type
        ''' gets a failure result saying no compatible engine is connected.
        ''' </summary>
        Public Overrides Async Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String))) Implements IMediaEngineList.GetMediaEngineEncodersStateAsync
            EnterMethod()

            If Not IsAuthenticated() Then
                ExitMethod("not logged in")
                Return New ObjectResult(Of List(Of String))(Nothing, "Not Authenticated")
            End If

            Dim engine As MyriadMediaEngineCore6.MediaEngine = GetMyMediaEngine()
            If engine Is Nothing Then
                Await Task.CompletedTask
                ' This early return sits outside the Try, so ExitMethod is called directly here.
                ' Later paths rely on the Finally block.
                ExitMethod("Engine not found")
                Return New ObjectResult(Of List(Of String))(Nothing, "Media Engine not found")
            End If

            Try
                If engine.PlayersType = MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.Remote Then
                    ' The remote client's result is returned as is. Its success or failure comes
                    ' from the remote engine.
                    Return Await engine.RemoteMediaEngineClient.GetEncodersStateAsync
                End If

                Await Task.CompletedTask
                Return New ObjectResult(Of List(Of String))(Nothing, "Not connected to a compatible Media Engine")
            Catch ex As Exception
                ' ReportError logs the context text with the exception. Its return value becomes
                ' the result's object, and the exception is attached to the returned result.
                Dim reportExceptionResult = ReportError("requesting the Encoders state from the Remote Media Engine", ex)
                Return New ObjectResult(Of List(Of String))(reportExceptionResult, ex)
            Finally
                ExitMethod()
            End Try
        End Function
#End Region

    End Class
End Namespace

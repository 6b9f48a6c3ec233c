#If WITHPLAYOUT = -1 Then

Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.WebService
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadCore6.Connections.SignalR
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager


    Public Async Function StationGetSelectedEnablerCodeInfo() As Task(Of ObjectResult(Of StationEnablerCodeInfo)) Implements IPlayoutManager.StationGetSelectedEnablerCodeInfo
        If Not IsAuthenticated() Then Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
        If MyWpfExtension.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)
        Dim stationId = GetSelectedStationId()
        Final("Resolved SelectedStationId: '{0}'", stationId)
        ' A negative id means no station is selected, so the first active station's key is used
        ' instead; if no stations are active this gives the key type's default, and the lookup
        ' below then reports the station as not open.
        If stationId < 0 Then stationId = MyWpfExtension.Application.ActiveStations.Keys.FirstOrDefault
        Dim activeStationInfo As ActiveStationInfo = Nothing
        ' The looked-up station info is not used afterwards; this lookup only confirms that the
        ' resolved station is currently open.
        If Not MyWpfExtension.Application.ActiveStations.TryGetValue(stationId, activeStationInfo) Then Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, My.Resources.DatabaseResources.StationNotOpenText)

        ' The enabler code is read for the resolved id, which may be the fallback station rather
        ' than the caller's selection.
        Dim result = Await MyWpfExtension.Application.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, False, False, True)
        ' A missing enabler code and an expired one both produce the same expired message, so
        ' callers cannot tell the two apart.
        If result Is Nothing OrElse result.HasExpired Then Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, My.Resources.PlayoutStringResources.StationEnablerHasExpiredText)
        Return New ObjectResult(Of StationEnablerCodeInfo)(result)
    End Function

    ''' <summary>
    ''' Switches the single open station by id; it refuses in multi-station mode and treats a
    ''' station that is already active as success without reloading it.
    ''' </summary>
    Public Async Function ChangeStation(ByVal stationId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.ChangeStation
        Enter("newStation: {0}", stationId)

        If Not IsAuthenticated() Then
            [Exit](My.Resources.GeneralResources.NotAuthenticatedText)
            Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        If MyWpfExtension.Application.PlayoutSettings.MultiStationEnabled Then
            [Exit]("Not Allowed in MultiStationEnabled mode")
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotAllowedInMultistationModeText)
        End If

        ' In single-station mode, finding the id already among the active stations counts as
        ' success, so repeated requests for the same station are harmless.
        If MyWpfExtension.Application.ActiveStations.ContainsKey(stationId) Then
            [Exit]("Already on that station")
            Return New BooleanResult(True)
        End If

        ' Dispatcher.Invoke runs the lambda on the UI thread and hands back the Task from
        ' AddStationAsync; that task is awaited here, so the station load may still be running
        ' after Invoke has returned.
        Dim result = Await MyWpfExtension.Application.Dispatcher.Invoke(Function()
                                                                            Return MyWpfExtension.Application.AddStationAsync(stationId, Nothing)
                                                                        End Function)
        [Exit]()
        Return New BooleanResult(result)
    End Function


    ''' <summary>
    ''' Adds the calling connection to the SignalR groups for a station's media engine, but only
    ''' after authentication, station resolution, enabler feature checks and player host caching all
    ''' succeed; each failure returns False with a reason.
    ''' </summary>
    Public Overrides Async Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        Enter()

        If Not IsAuthenticated() Then
            [Exit](My.Resources.GeneralResources.NotAuthenticatedText)
            Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        Dim stationId = GetSelectedStationId()
        Final("Resolved SelectedStationId: '{0}'", stationId)
        ' The engine is fetched early but only null-checked after the enabler checks, so a
        ' licensing failure is reported before a missing media engine.
        Dim mediaEngine = GetMyMediaEngine()
        Dim activeStationInfo As ActiveStationInfo = Nothing
        If stationId < 0 Then
            ' With no selection the first active station is taken; if none are active this stays
            ' Nothing and the message below shows the negative id.
            activeStationInfo = MyWpfExtension.Application.ActiveStations.Values.FirstOrDefault
        Else
            If Not MyWpfExtension.Application.ActiveStations.TryGetValue(stationId, activeStationInfo) Then
                [Exit](My.Resources.DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.StationNotFound0Text, stationId))
            End If
        End If
        If activeStationInfo Is Nothing Then
            [Exit]("Station not opened")
            Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.Station0NotOpenedText, stationId))
        End If
        Final("Resolved Station :{0}", activeStationInfo.ToString)
        ' From here on the station's own id replaces the requested one, so cache keys and group
        ' names always use a real station id.
        stationId = activeStationInfo.StationInfo.StationId

        ' Check that the station has enabled this application
        Dim stationEnabler = Await MyWpfExtension.Application.MyriadDatabase.ReadStationEnablerCodeAsync(activeStationInfo.StationInfo.StationId, False, False, True)
        If stationEnabler Is Nothing Then
            [Exit]("Station does not have a Station Enabler Code")
            Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.Station0DoesNotHaveStationEnablerCodeText, stationId))
        End If
        Try
            ' ApplicationType comes from the caller's connection state; if it is absent or cannot
            ' be converted, the conversion throws and the Catch reports it. Application types not
            ' listed here pass with no feature check.
            Select Case CType(Clients.CallerState.ApplicationType, ClientApplicationTypeEnum)
                Case ClientApplicationTypeEnum.AudioPlayout, ClientApplicationTypeEnum.RemoteControl
                    If Not stationEnabler.PlayoutRemotePro Then
                        [Exit]("Station does not have Playout Remote Pro features enabled")
                        Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.Station0DoesNotDoesNotHavePlayoutRemoteProFeaturesEnabledText, stationId))
                    End If
                Case ClientApplicationTypeEnum.AudioBridge, ClientApplicationTypeEnum.ConferenceControl
                    ' Either the AnywherePro or the AnywherePlus flag is enough for bridge and
                    ' conference clients.
                    If Not stationEnabler.AnywherePro AndAlso Not stationEnabler.AnywherePlus Then
                        [Exit]("Station does not have Anywhere Pro features enabled")
                        Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.Station0DoesNotDoesNotHaveAnywhereProFeaturesEnabledText, stationId))
                    End If
            End Select
        Catch ex As Exception
            [Exit]("Application has not reported it's ApplicationType")
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectingApplicationHasNotReportedItsApplicationTypeText)
        End Try

        If mediaEngine Is Nothing Then
            [Exit]("No media engine found")
            Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.NoMediaEngineFoundForStation0Text, stationId))
        End If

        Final("Resolved MediaEngine type:{0}", mediaEngine.PlayersType)

        Try
            Dim cache = MyWpfExtension.Application.SharedWebServiceHost.MediaPlayerHostCache
            ' Player hosts are created once per station: if any cache entry for this station
            ' exists, nothing is added. Otherwise one host is added per player, keyed by
            ' (stationId, player.Reference).
            If cache.Any(Function(p) p.Key.Item1 = stationId) Then

            Else
                For Each player In mediaEngine.MediaPlayers.Players.Values
                    Dim host As New MediaPlayerHost(Of PlayoutManager)(stationId, player)
                    cache.Add(New Tuple(Of Integer, Integer)(stationId, player.Reference), host)
                Next
            End If

        Catch ex As Exception
            ' Any exception while reading or filling the cache aborts the call before the
            ' connection joins any group.
            Dim message = ReportError("checking the MediaPlayerHost Cache for players", ex)
            [Exit]("Failed: " & message)
            Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.ValueForStation1Text, message, stationId))
        End Try

        Try
            ' The normal group is always joined; the rapid-position group is joined in addition
            ' only when requested. If the second Add fails, the connection stays in the first
            ' group even though False is returned.
            Await Groups.Add(Context.ConnectionId, SharedFn.GetMediaEngineGroupName(stationId, False))
            If rapidPositionUpdates Then Await Groups.Add(Context.ConnectionId, SharedFn.GetMediaEngineGroupName(stationId, True))
        Catch ex As Exception
            [Exit]("Failed " & ex.Message)
            ' Here the exception itself goes into the result instead of a formatted resource
            ' message.
            Return New BooleanResult(False, ex)
        End Try

        [Exit]()
        Return New BooleanResult(True)

    End Function

End Class
End Namespace
#End If

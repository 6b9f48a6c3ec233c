' Serves playout data to remote clients through SignalR and pushes split-player events back to
' them. Request methods read a media item's first stored image file, the station's active QAE
' items, and SmartInfo values, and they add or remove the calling connection from its station's
' event group. Each request method checks authentication first, then the database, station or
' engine it needs. Every refusal or failure comes back inside a BooleanResult or ObjectResult
' carrying a message or exception, not as a thrown error. The handlers at the end fetch the hub
' context from GlobalHost and call one remote connection's callback for each event.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Fn
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.History
Imports GaldeLio.MyriadMediaEngineCore6.MediaImage
Imports GaldeLio.MyriadMediaEngineCore6.Science
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayout6.My
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.Publishing6.BugsNet
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

Namespace Connections.SignalR


    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager

#Region "Implement IPlayoutManager"


        '----------------------------------------------------------------------------------------------------
        '   Get Cd Image
        '----------------------------------------------------------------------------------------------------
        Public Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte()) Implements IPlayoutManager.MediaReadImage
            ' Logs the arguments on entry, and each return path below logs its own reason first,
            ' so a trace shows which check ended the call.
            Debug.EnterMethod("mediaId: {0}, imageType: {1}", mediaId, imageType.ToString)

            ' Authentication is checked before the database, so an unauthenticated caller always
            ' gets the authentication message even when no database is open.
            If Not IsAuthenticated() Then
                Debug.ExitMethod(GeneralResources.NotAuthenticatedText)
                Return New ObjectResult(Of Byte())(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            If MyriadPlayoutApplication.MyriadDatabase Is Nothing Then
                Debug.ExitMethod(DatabaseResources.NoDatabaseOpenText)
                Return New ObjectResult(Of Byte())(Nothing, DatabaseResources.NoDatabaseOpenText)
            End If

            'current;
            Dim images = MyriadPlayoutApplication.MyriadDatabase.Media.ReadItemImages(mediaId)
            ' Both a Nothing list and an empty list return a default ObjectResult, which carries
            ' no data and no message text from here.
            If images Is Nothing OrElse images.Count = 0 Then
                Debug.ExitMethod("no image")
                Return New ObjectResult(Of Byte())
            End If

            ' Only the first entry is used: with three images stored, images(0).Location is read
            ' and the other two are ignored.
            Dim imagePath As String = images(0).Location
            If String.IsNullOrWhiteSpace(imagePath) Then
                Debug.ExitMethod("no image")
                Return New ObjectResult(Of Byte())
            End If

            ' A location that is set but whose file is missing is handled like no image, with the
            ' same empty result and no error text.
            If Not CheckFileExists(imagePath) Then
                Debug.ExitMethod("no image")
                Return New ObjectResult(Of Byte())
            End If

            'read;
            Try
                ' Loads the whole file into memory in one call, and any IO exception is caught
                ' below rather than escaping to the client.
                Dim data() As Byte = System.IO.File.ReadAllBytes(imagePath)
                Debug.ExitMethod("returning image")
                Return New ObjectResult(Of Byte())(data)
            Catch ex As Exception
                Debug.ExitMethod("failed to read image")
                ' The exception object is wrapped in the result, so the caller receives the
                ' failure details rather than only a message.
                Return New ObjectResult(Of Byte())(ex)
            End Try

        End Function


#End Region

#Region "Implement IQaeClient"

        ''' <summary>
        ''' Unlike the other request methods, this one writes no Debug entry or exit lines. Its
        ''' checks run in the order authentication, database, selected station, then QAE state.
        ''' </summary>
        Public Function QaeGetCurrentItems() As ObjectResult(Of QaeItems) Implements IPlayoutManager.QaeGetCurrentItems
            If Not IsAuthenticated() Then
                Return New ObjectResult(Of QaeItems)(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            If MyriadPlayoutApplication.MyriadDatabase Is Nothing Then
                Return New ObjectResult(Of QaeItems)(Nothing, DatabaseResources.NoDatabaseOpenText)
            End If

            Dim station = GetSelectedStation()
            If station Is Nothing Then
                Return New ObjectResult(Of QaeItems)(Nothing, DatabaseResources.StationNotOpenText)
            End If

            Dim qae = station.Qae
            ' The null-conditional makes a missing Qae and a Qae without QaeState give the same
            ' NoQae message.
            If qae?.QaeState Is Nothing Then
                Return New ObjectResult(Of QaeItems)(Nothing, PlayoutStringResources.NoQaeText)
            End If

            'get items;
            Dim qaeItems As New QaeItems(qae.ActiveItems.QaeItems)
            ' The result holds a new QaeItems built from the active items, not the ActiveItems
            ' object itself.
            Return New ObjectResult(Of QaeItems)(qaeItems)
        End Function

        ''' <summary>
        ''' Joins the caller's connection to the selected station's group so that messages sent to
        ''' that group reach this client. QaeStopEvents reverses it. No database check is made here,
        ''' only authentication and station.
        ''' </summary>
        Public Function QaeStartEvents() As BooleanResult Implements IPlayoutManager.QaeStartEvents
            Debug.EnterMethod()

            If Not IsAuthenticated() Then
                Debug.ExitMethod(GeneralResources.NotAuthenticatedText)
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            'get station;
            Dim station = GetSelectedStation()
            If station Is Nothing Then
                Debug.ExitMethod("Selected Station not found")
                Return New BooleanResult(False, PlayoutStringResources.SelectedStationNotFoundText)
            End If

            'listen;
            Try
                ' The group name comes from the station id through GetStationGroupName, so Start
                ' and Stop must resolve the same station to act on the same group.
                Me.Groups.Add(Me.Context.ConnectionId, GetStationGroupName(station.StationInfo.StationId))
                Debug.ExitMethod("")
                Return New BooleanResult(True)
            Catch ex As Exception
                Debug.ExitMethod("Failed " & ex.Message)
                Return New BooleanResult(False, ex)
            End Try

        End Function

        ''' <summary>
        ''' Mirror of QaeStartEvents: same checks, same messages, same group-name derivation.
        ''' </summary>
        Public Function QaeStopEvents() As BooleanResult Implements IPlayoutManager.QaeStopEvents
            Debug.EnterMethod()

            If Not IsAuthenticated() Then
                Debug.ExitMethod(GeneralResources.NotAuthenticatedText)
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            'get station;
            Dim station = GetSelectedStation()
            If station Is Nothing Then
                Debug.ExitMethod("Selected Station not found")
                Return New BooleanResult(False, PlayoutStringResources.SelectedStationNotFoundText)
            End If

            'stop listening;
            Try
                ' Uses the same connection id and group name as the add, so only a connection that
                ' joined this station's group is affected.
                Me.Groups.Remove(Me.Context.ConnectionId, GetStationGroupName(station.StationInfo.StationId))
                Debug.ExitMethod("")
                Return New BooleanResult(True)
            Catch ex As Exception
                Debug.ExitMethod("Failed " & ex.Message)
                Return New BooleanResult(False, ex)
            End Try

        End Function


#End Region

#Region "Implement ISmartInfoClient"


        ''' <summary>
        ''' Reads the engine from the selected station's web service host, or from the shared host
        ''' when no station is selected. The weather, traffic and custom-report methods below pick
        ''' their engine the same way.
        ''' </summary>
        Public Function SmartInfoGetCurrentItem() As ObjectResult(Of SmartInfo.SmartInfoItem) Implements IPlayoutManager.SmartInfoGetCurrentItem
            If Not IsAuthenticated() Then
                Return New ObjectResult(Of SmartInfo.SmartInfoItem)(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            Dim engine As SmartInfo.SmartInfoEngine = Nothing

            'get station;
            Dim station = GetSelectedStation()
            If station IsNot Nothing Then
                ' When a station is selected, the shared host is never consulted, even if this
                ' station's engine is Nothing. That case still ends in the not-available message.
                engine = station.WebServiceHost.SmartInfoEngine
            Else
                ' The null-conditional yields Nothing when there is no shared host, which leads to
                ' the not-available result below.
                engine = MyriadPlayoutApplication.SharedWebServiceHost?.SmartInfoEngine
            End If

            If engine Is Nothing Then
                Return New ObjectResult(Of SmartInfo.SmartInfoItem)(Nothing, PlayoutStringResources.SmartinfoNotAvailableText)
            End If

            'get values;
            Return New ObjectResult(Of SmartInfo.SmartInfoItem)(engine.SmartInfo)
        End Function

        ''' <summary>
        ''' Returns the engine's current weather report as held at call time. No refresh is
        ''' requested here.
        ''' </summary>
        Public Function SmartInfoGetCurrentWeather() As ObjectResult(Of SmartInfo.Weather.WeatherReport) Implements IPlayoutManager.SmartInfoGetCurrentWeather
            If Not IsAuthenticated() Then
                Return New ObjectResult(Of SmartInfo.Weather.WeatherReport)(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            Dim engine As SmartInfo.SmartInfoEngine = Nothing

            'get station;
            Dim station = GetSelectedStation()
            If station IsNot Nothing Then
                engine = station.WebServiceHost.SmartInfoEngine
            Else
                engine = MyriadPlayoutApplication.SharedWebServiceHost?.SmartInfoEngine
            End If

            If engine Is Nothing Then
                Return New ObjectResult(Of SmartInfo.Weather.WeatherReport)(Nothing, PlayoutStringResources.SmartinfoNotAvailableText)
            End If

            'get values;
            Return New ObjectResult(Of SmartInfo.Weather.WeatherReport)(engine.SmartInfoWeatherReport)
        End Function

        ''' <summary>
        ''' Returns the engine's latest traffic report. Engine selection and error messages match
        ''' SmartInfoGetCurrentItem.
        ''' </summary>
        Public Function SmartInfoGetCurrentTraffic() As ObjectResult(Of SmartInfo.Traffic.TrafficReport) Implements IPlayoutManager.SmartInfoGetCurrentTraffic
            If Not IsAuthenticated() Then
                Return New ObjectResult(Of SmartInfo.Traffic.TrafficReport)(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            Dim engine As SmartInfo.SmartInfoEngine = Nothing

            'get station;
            Dim station = GetSelectedStation()
            If station IsNot Nothing Then
                engine = station.WebServiceHost.SmartInfoEngine
            Else
                engine = MyriadPlayoutApplication.SharedWebServiceHost?.SmartInfoEngine
            End If

            If engine Is Nothing Then
                Return New ObjectResult(Of SmartInfo.Traffic.TrafficReport)(Nothing, PlayoutStringResources.SmartinfoNotAvailableText)
            End If

            'get values;
            Return New ObjectResult(Of SmartInfo.Traffic.TrafficReport)(engine.LatestTrafficReport)
        End Function

        ''' <summary>
        ''' Only tab 1 is mapped to a report. For example, tabNumber 2 or 0 passes the engine check
        ''' and then returns an empty result with no message.
        ''' </summary>
        Public Function SmartInfoGetCurrentCustomReport(tabNumber As Integer) As ObjectResult(Of SmartInfo.Custom.CustomTabReport) Implements IPlayoutManager.SmartInfoGetCurrentCustomReport
            If Not IsAuthenticated() Then
                Return New ObjectResult(Of SmartInfo.Custom.CustomTabReport)(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            Dim engine As SmartInfo.SmartInfoEngine = Nothing

            'get station;
            Dim station = GetSelectedStation()
            If station IsNot Nothing Then
                engine = station.WebServiceHost.SmartInfoEngine
            Else
                engine = MyriadPlayoutApplication.SharedWebServiceHost?.SmartInfoEngine
            End If

            If engine Is Nothing Then
                Return New ObjectResult(Of SmartInfo.Custom.CustomTabReport)(Nothing, PlayoutStringResources.SmartinfoNotAvailableText)
            End If

            'get values;
            Select Case tabNumber
                ' Tab 1 maps to the engine's LatestCustomTab1Report.
                Case 1
                    Return New ObjectResult(Of SmartInfo.Custom.CustomTabReport)(engine.LatestCustomTab1Report)
                ' Any other tab number falls through to a default ObjectResult, which has no data
                ' and no error text.
                Case Else
                    Return New ObjectResult(Of SmartInfo.Custom.CustomTabReport)()
            End Select

        End Function


#End Region

        '---------------------------------------------------------------------------------------------
        '   Handlers
        '---------------------------------------------------------------------------------------------
        Private Shared Sub HandleSendSplitGroupAction(sender As RemoteSplitPlayer, e As SplitGroupActionEventArgs)
            ' Shared handler with no hub instance behind it, so it cannot use Me.Clients. It
            ' obtains the hub context from GlobalHost to reach connected clients outside a hub
            ' call.
            Debug.EnterMethod()

            Try
                ' The typed overload returns a context whose client proxies expose the
                ' IPlayoutManagerCallback methods directly.
                Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                If hubContext Is Nothing Then
                    Debug.ExitMethod("Cannot get basic SignalR Context")
                    Exit Sub
                End If

                ' Targets only the connection id stored on the sending RemoteSplitPlayer, not a
                ' station group, so one remote player receives the action.
                hubContext.Clients.Client(sender.RemoteConnectionId).SplitGroupActionByCallback(e)

            Catch ex As Exception
                ' Failures are reported with the target connection id and not rethrown, so the
                ' code that raised the event does not see the exception.
                Debug.ReportError(String.Format(PlayoutStringResources.CallingRemoteSplitPlayer0ToSendSplitGroupActionText, sender.RemoteConnectionId), ex, True)
            Finally
                Debug.ExitMethod()
            End Try
        End Sub

        ''' <summary>
        ''' Same pattern as HandleSendSplitGroupAction: it fetches the global context and sends the
        ''' break action to the sender's connection only.
        ''' </summary>
        Private Shared Sub HandleSendSplitBreakAction(sender As RemoteSplitPlayer, e As SplitBreakActionEventArgs)
            Debug.EnterMethod()

            Try
                Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                If hubContext Is Nothing Then
                    Debug.ExitMethod("Cannot get basic SignalR Context")
                    Exit Sub
                End If

                ' Delivers the break-action arguments to the remote player's
                ' SplitBreakActionByCallback.
                hubContext.Clients.Client(sender.RemoteConnectionId).SplitBreakActionByCallback(e)

            Catch ex As Exception
                Debug.ReportError(String.Format(PlayoutStringResources.CallingRemoteSplitPlayer0ToSendSplitGroupActionText, sender.RemoteConnectionId), ex, True)
            Finally
                Debug.ExitMethod()
            End Try
        End Sub

        ''' <summary>
        ''' Instance handler, but it still goes through the GlobalHost context rather than the hub's
        ''' own Clients, just as the shared handlers do.
        ''' </summary>
        Private Sub HandleSendCurrentShowInformation(sender As RemoteSplitPlayer, e As ShowInformationEventArgs)
            Debug.EnterMethod()

            Try
                Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                If hubContext Is Nothing Then
                    Debug.ExitMethod("Cannot get basic SignalR Context")
                    Exit Sub
                End If

                ' Sends the show information only to the connection that belongs to this
                ' RemoteSplitPlayer.
                hubContext.Clients.Client(sender.RemoteConnectionId).SetCurrentShowInformationByCallback(e)

            Catch ex As Exception
                Debug.ReportError(String.Format(PlayoutStringResources.CallingRemoteSplitPlayer0ToSetCurrentShowInformationText, sender.RemoteConnectionId), ex, True)
            Finally
                Debug.ExitMethod()
            End Try
        End Sub

        ''' <summary>
        ''' Forwards a social media message to the remote split player's connection, with the same
        ''' context lookup and error reporting as the other handlers.
        ''' </summary>
        Private Sub HandleSendSocialMessage(sender As RemoteSplitPlayer, e As SocialMediaMessageEventArgs)
            Debug.EnterMethod()

            Try
                Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                If hubContext Is Nothing Then
                    Debug.ExitMethod("Cannot get basic SignalR Context")
                    Exit Sub
                End If

                ' Any exception from resolving the client or sending is caught below and reported
                ' with the connection id.
                hubContext.Clients.Client(sender.RemoteConnectionId).SendSocialMessageByCallback(e)

            Catch ex As Exception
                Debug.ReportError(String.Format(PlayoutStringResources.CallingRemoteSplitPlayer0ToSetCurrentShowInformationText, sender.RemoteConnectionId), ex, True)
            Finally
                Debug.ExitMethod()
            End Try
        End Sub

    End Class

End Namespace

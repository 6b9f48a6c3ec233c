#Region "Imports"
Imports System.Reflection
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Connections
Imports GaldeLio.Common6.Logging.Events
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.Engine
Imports GaldeLio.MyriadMediaEngineCore6.Interfaces
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports MWRC = GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Interfaces
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Client

#End Region

Namespace Connections.SignalR
	Partial Public Class PlayoutManager
		Inherits EngineManagerBase(Of IPlayoutManagerCallback)
		Implements IPlayoutManager

#Region "Event Handlers"

#Region "Splits"
		''' <summary>
		''' Exposes playout operations to SignalR clients. It relays now-playing data from a remote
		''' split player to that player's own connection, records authentication per connection, and
		''' answers time, version and open-station queries. The split handler runs outside any hub
		''' call, so it fetches a hub context from GlobalHost instead of using the hub's own
		''' Clients. Authentication marks the connection in AuthenticatedConnections and in the
		''' caller's round-tripped state, and later calls such as the station query check
		''' IsAuthenticated before doing any work.
		''' </summary>
		Private Sub HandleSendSplitNowPlayingInformation(sender As RemoteSplitPlayer, e As NowPlayingEventArgs)
			___BRDebug.EnterMethod2()

			Try
				' Get a hub context appropriate for this hub
				Dim context = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()

				' Without a context nothing can be sent, so the handler logs and leaves; the
				' Finally block still runs.
				If context Is Nothing Then
					___BRDebug.ExitMethod2(, "Cannot get basic SignalR Context")
					Exit Sub
				End If

				' Only the connection whose id matches the sender's RemoteConnectionId receives
				' the event args, passed on unchanged.
				context.Clients.
						Client(sender.RemoteConnectionId).
						SetCurrentAndNextLogItemsByCallback(e)

			Catch ex As Exception
				' Failures are logged rather than rethrown, so one unreachable remote player does
				' not propagate back to whatever raised the event.
				___BRDebug.ReportError(
					String.Format(
						PlayoutStringResources.CallingRemoteSplitPlayer0ToSetNowPlayingInformationText,
						sender.RemoteConnectionId),
					ex, True)
			Finally
				___BRDebug.ExitMethod2()
			End Try
		End Sub
#End Region

#End Region

#Region "Authentication"

#Region "Open Authentication Method"

		''' <summary>
		''' Clients that do not state their application type are recorded as Unknown, so they never
		''' join the Anywhere connection list.
		''' </summary>
		Public Async Function Authenticate _
			(username As String, passwordMd5 As String) As Task(Of BooleanResult) _
			Implements IPlayoutManager.Authenticate

			Return Await Me.AuthenticateWithApplicationType(
				username, passwordMd5, ClientApplicationTypeEnum.Unknown)
		End Function

		Public Async Function AuthenticateWithApplicationType _
			(username As String,
			 passwordMd5 As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult) _
			Implements IPlayoutManager.AuthenticateWithApplicationType
			' Awaiting a completed task lets this synchronous body satisfy the Async signature.
			Await Task.CompletedTask

			' Record on the server that the client is authenticated, and tell the client in its state
			AuthenticatedConnections(Me.Context.ConnectionId) = True
			' CallerState values travel back to the calling client, so it sees the same
			' authenticated flag, user name and type.
			Me.Clients.CallerState.IsAuthenticated = True
			Me.Clients.CallerState.UserName = username
			Me.Clients.CallerState.ApplicationType = appType

			Select Case appType
				Case ClientApplicationTypeEnum.PglInfoMonitor, ClientApplicationTypeEnum.Anywhere
					' Only PglInfoMonitor and Anywhere clients are registered; the
					' null-conditional calls do nothing if the application or host is missing.
					My.Application?.SharedWebServiceHost?.AddAnywhereConnection(Me.Context.ConnectionId)
			End Select

			' A failed broadcast to the other clients is swallowed, so the caller still gets a
			' True result.
			Try
				Me.Clients.Others.
						RemoteUserAuthenticated(username)
			Catch : End Try

			Return New BooleanResult(True)
		End Function

		Public Async Function GetCurrentTime _
			() As Task(Of IPlayoutManager.CurrentTimeResult) _
			Implements IPlayoutManager.GetCurrentTime
			Await Task.CompletedTask
			' Local and UTC times come from two separate clock reads.
			Return New IPlayoutManager.CurrentTimeResult() With
			{
				.CurrentTimeLocal = Date.Now,
				.CurrentTimeUtc = Date.UtcNow
			}
		End Function

#End Region

#End Region

#Region "GetApplicationVersion"
		Public Overrides Async Function GetApplicationVersion() _
			As Task(Of ObjectResult(Of GaldeLio.MyriadCore6.CoreClasses.ApplicationVersion))
			___BRDebug.EnterMethod2()
			Await Task.CompletedTask
			Try
				' File and product versions come from the resource assembly's file, while
				' AssemblyVersion comes from My.Application.Info.
				Dim version = FileVersionInfo.GetVersionInfo(Application.ResourceAssembly.Location)

				Dim appcversion As New ApplicationVersion With {
							.AssemblyVersion = My.Application.Info.Version,
							.InformationVersion = version.ProductVersion,
							.FileVersion = version.FileVersion
				}
				___BRDebug.ExitMethod2()

				Return New ObjectResult(Of ApplicationVersion)(appcversion)
			Catch ex As Exception
				___BRDebug.ReportError("failed to return version", ex, True)
				___BRDebug.ExitMethod2(, "failed")

				' The exception is carried back inside the result instead of being thrown to the
				' client.
				Return New ObjectResult(Of ApplicationVersion)(ex)
			End Try

		End Function

#End Region

#Region "StationGetFields"
		Public Async Function StationGetOpenStations() As Task(Of ObjectResult(Of List(Of GaldeLio.MyriadDatabaseCore6.StationInfo))) _
			Implements IPlayoutManager.StationGetOpenStations
			Await Task.CompletedTask
			' The authentication check comes first, so unauthenticated callers get that message
			' even when no stations are open.
			If Not Me.IsAuthenticated Then _
				Return New ObjectResult(Of List(Of GaldeLio.MyriadDatabaseCore6.StationInfo))(
					Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
			If My.Application.ActiveStations.Count = 0 Then _
				Return New ObjectResult(Of List(Of GaldeLio.MyriadDatabaseCore6.StationInfo))(
					Nothing, PlayoutStringResources.NoStationsOpenText)


			' Each active station entry's StationInfo is copied into a new list, in the
			' dictionary's enumeration order.
			Return New ObjectResult(Of List(Of GaldeLio.MyriadDatabaseCore6.StationInfo))(
				(From s In My.Application.ActiveStations Select s.Value.StationInfo).ToList)

		End Function

#End Region

	End Class
End Namespace

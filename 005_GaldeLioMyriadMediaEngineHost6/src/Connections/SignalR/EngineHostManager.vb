Imports System.Diagnostics
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.EngineHost.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.MyriadMediaEngineCore6.Connections.EngineHost
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineHost6.My.Resources
Imports GaldeLio.Localisation
Namespace Connections.SignalR
    Public Class EngineHostManager
        Inherits EngineManagerBase(Of IEngineHostManagerCallback)
        Implements IEngineHostManager

        ''' <summary>
        ''' Per-instance watcher over this hub; in this class it only records a
        ''' "GetApplicationVersion" event each time a client asks for the version.
        ''' </summary>
        Private ReadOnly Property MetricsWatcher As New ObjectWatcher(Me)

        ''' <summary>
        ''' Shared across all hub instances, because a new hub object is created per call while the
        ''' count must reflect every live client. It is changed only through Interlocked in
        ''' IncrementClientCount and DecrementClientCount.
        ''' </summary>
        Private Shared _ClientCount As Integer
        ''' <summary>The SignalR connections counted, so a reconnect without a disconnect is counted once.</summary>
        Private Shared ReadOnly _CountedConnectionIds As New Concurrent.ConcurrentDictionary(Of String, Boolean)

        ''' <summary>
        ''' Returns the current number of counted clients as seen by other parts of the host.
        ''' </summary>
        Friend Shared Function GetClientCount() As Integer
            Return EngineHostManager._ClientCount
        End Function

        ''' <summary>
        ''' Raises the shared client count and, once at least one client is present, asks the media
        ''' engine server to cancel any pending start of the fallback list.
        ''' </summary>
        Friend Shared Sub IncrementClientCount()
            Interlocked.Increment(EngineHostManager._ClientCount)
            ' Example: the first client connects, the count goes from 0 to 1, so the fallback
            ' start is cancelled; a second client (1 to 2) repeats the cancel call.
            If EngineHostManager._ClientCount > 0 Then
                My.Application?.MediaEngineServer?.CancelStartFallbackListPlaying()
            End If
        End Sub

        ''' <summary>
        ''' Lowers the shared client count and, when no clients remain, asks the media engine server
        ''' to start playing the fallback list.
        ''' </summary>
        Friend Shared Sub DecrementClientCount()
            Interlocked.Decrement(EngineHostManager._ClientCount)
            ' Uses <= rather than = so a count that has gone below zero still triggers the
            ' fallback. Example: the last client leaves, 1 goes to 0, and fallback playback
            ' starts.
            If EngineHostManager._ClientCount <= 0 Then
                My.Application?.MediaEngineServer?.StartFallbackListPlaying()
            End If
        End Sub


        ''' <summary>
        ''' TryAdd succeeds only for a connection id not yet recorded, so the count rises once per
        ''' connection.
        ''' </summary>
        Public Overrides Function OnConnected() As Task
            If _CountedConnectionIds.TryAdd(Context.ConnectionId, True) Then IncrementClientCount()
            Return MyBase.OnConnected()
        End Function

        ''' <summary>
        ''' A reconnect of an id already counted by OnConnected finds it in the dictionary, TryAdd
        ''' fails and the count stays unchanged. An id that was dropped by a disconnect is counted
        ''' again here.
        ''' </summary>
        Public Overrides Function OnReconnected() As Task
            If _CountedConnectionIds.TryAdd(Context.ConnectionId, True) Then IncrementClientCount()
            Return MyBase.OnReconnected()
        End Function

        ''' <summary>
        ''' TryRemove succeeds only for an id that was counted, so a disconnect for an unknown or
        ''' already removed id never lowers the count. This keeps connect and disconnect pairs
        ''' balanced.
        ''' </summary>
        Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
            If _CountedConnectionIds.TryRemove(Context.ConnectionId, Nothing) Then DecrementClientCount()
            Return MyBase.OnDisconnected(stopCalled)
        End Function

        ''' <summary>
        ''' Returns the profile name from the host settings, or a result carrying the not-logged-in
        ''' text if authentication fails. Missing settings give a Nothing value rather than an
        ''' error.
        ''' </summary>
        Public Overrides Function GetProfileName() As StringResult
            If Not IsAuthenticated() Then Return New StringResult(Nothing, GeneralResources.NotLoggedInText)

            Return New StringResult(My.Application?.EngineHostSettings?.ProfileName)
        End Function

        ''' <summary>
        ''' Returns True unconditionally, so every "not logged in" branch in this class depends only
        ''' on what this method returns.
        ''' </summary>
        Public Overrides Function IsAuthenticated() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Resolves the engine through the application's media engine server, which the base class
        ''' uses for engine-level calls.
        ''' </summary>
        Protected Overrides Function GetMyMediaEngine() As MediaEngine
            Return My.Application?.MediaEngineServer.MediaEngine
        End Function

        ''' <summary>
        ''' Looks up a player by its reference in the shared player-host cache and returns Nothing
        ''' when no host is cached for that reference. The cache is filled in
        ''' MediaEngineStartEvents.
        ''' </summary>
        Protected Overrides Function GetMyMediaPlayer(playerReference As Integer) As MediaPlayerBase
            Dim mediaPlayerHost As MediaPlayerHost(Of EngineHostManager) = Nothing
            If WebServiceHost.MediaPlayerHostCache.TryGetValue(playerReference, mediaPlayerHost) Then
                Return mediaPlayerHost?.MediaPlayer
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Replaces the server's fallback list. A Nothing list is rejected with the invalid media
        ''' list text before anything reaches the server.
        ''' </summary>
        Public Function SetFallbackMediaList(mediaList As MediaList) As BooleanResult Implements IEngineHostManager.SetFallbackMediaList
            Dim debugState As DebugMode = DebugMode.On
            ___BRDebug.EnterMethod2(debugState, "", "SetFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 830)

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.On, "not logged in", "SetFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 833)
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            End If

            If mediaList Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.On, "mediaList is nothing", "SetFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 838)
                Return New BooleanResult(False, MediaResources.MediaListIsNotValidText)
            End If

            ' The received list is passed through shared validation before it is handed to the
            ' server, so the server only receives a list that has been through this step.
            MediaEngCoreShared.ValidateReceivedMediaList(mediaList)

            My.Application.MediaEngineServer.SetFallbackMediaList(mediaList)

            ___BRDebug.ExitMethod2(DebugMode.On, "", "SetFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 846)
            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' Empties the server's fallback list, subject to the same authentication check as the
        ''' other fallback calls.
        ''' </summary>
        Public Function ClearFallbackMediaList() As VoidResult Implements IEngineHostManager.ClearFallbackMediaList
            Dim debugState As DebugMode = DebugMode.On
            ___BRDebug.EnterMethod2(debugState, "", "ClearFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 852)

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.On, "not logged in", "ClearFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 855)
                Return New VoidResult(GeneralResources.NotLoggedInText)
            End If

            My.Application.MediaEngineServer.ClearFallbackMediaList()

            ___BRDebug.ExitMethod2(DebugMode.On, "", "ClearFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 862)
            Return New VoidResult()
        End Function


        ''' <summary>
        ''' Returns the list currently held by the server as the fallback, which may be Nothing if
        ''' none has been set.
        ''' </summary>
        Public Function GetFallbackMediaList() As ObjectResult(Of MediaList) Implements IEngineHostManager.GetFallbackMediaList
            Dim debugState As DebugMode = DebugMode.On
            ___BRDebug.EnterMethod2(debugState, "", "GetFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 868)

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.On, "not logged in", "GetFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 871)
                Return New ObjectResult(Of MediaList)(Nothing, GeneralResources.NotLoggedInText)
            End If

            ___BRDebug.ExitMethod2(DebugMode.On, "", "GetFallbackMediaList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 875)
            Return New ObjectResult(Of MediaList)(My.Application.MediaEngineServer.FallbackMediaList)
        End Function

        ''' <summary>
        ''' Reports whether the engine is currently playing its fallback list, as opposed to whether
        ''' a list has been set.
        ''' </summary>
        Public Function GetFallbackListRunningState() As BooleanResult Implements IEngineHostManager.GetFallbackListRunningState
            Dim debugState As DebugMode = DebugMode.On
            ___BRDebug.EnterMethod2(debugState, "", "GetFallbackListRunningState", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 880)

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.On, "not logged in", "GetFallbackListRunningState", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 883)
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            End If

            ___BRDebug.ExitMethod2(DebugMode.On, "", "GetFallbackListRunningState", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 887)
            Return New BooleanResult(My.Application.MediaEngineServer.MediaEngine.FallbackListIsRunning)
        End Function


        ''' <summary>
        ''' Delegates to the server, which both stops fallback playback and clears the list in one
        ''' call.
        ''' </summary>
        Public Function StopAndClearFallbackList() As VoidResult Implements IEngineHostManager.StopAndClearFallbackList
            Dim debugState As DebugMode = DebugMode.On
            ___BRDebug.EnterMethod2(debugState, "", "StopAndClearFallbackList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 892)

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.On, "not logged in", "StopAndClearFallbackList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 895)
                Return New VoidResult(GeneralResources.NotLoggedInText)
            End If

            My.Application.MediaEngineServer.StopAndClearFallbackList()

            ___BRDebug.ExitMethod2(DebugMode.On, "", "StopAndClearFallbackList", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 901)
            Return New VoidResult()
        End Function

        ''' <summary>
        ''' Returns the engine's play logs. The clearPlayLogCache flag is passed straight through to
        ''' the engine's GetPlayLogs.
        ''' </summary>
        Public Function GetPlayLogs(clearPlayLogCache As Boolean) As ObjectResult(Of List(Of PlayLogItem)) Implements IEngineHostManager.GetPlayLogs
            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.On, "not logged in", "GetPlayLogs", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 909)
                Return New ObjectResult(Of List(Of PlayLogItem))(Nothing, GeneralResources.NotLoggedInText)
            End If

            ' A missing engine gives a result carrying the no-engine text instead of an exception.
            Dim engine = GetMyMediaEngine()
            If engine Is Nothing Then
                Return New ObjectResult(Of List(Of PlayLogItem))(Nothing, MediaResources.NoMediaEngineFoundText)
            End If

            ' The request is written to the log history before the logs are fetched, so it is
            ' recorded even if fetching fails.
            WebServiceHost.WriteToLogHistory(MediaEngineResources.PlayLogsRequestedText, MediaEngCoreShared.LoggingLevelEnum.Information)

            Return New ObjectResult(Of List(Of PlayLogItem))(engine.GetPlayLogs(clearPlayLogCache))

        End Function

        ''' <summary>
        ''' Builds version information from three sources. The assembly version comes from
        ''' My.Application.Info, while the product and file versions come from the file version
        ''' resource of the WPF resource assembly on disk.
        ''' </summary>
        Public Overrides Async Function GetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion))
            Dim debugState As DebugMode = DebugMode.On
            ___BRDebug.EnterMethod2(debugState, "", "GetApplicationVersion", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 63)
            MetricsWatcher.TrackEvent("GetApplicationVersion")
            ' Awaiting an already completed task gives the Async method an Await, and the method
            ' still completes synchronously.
            Await Task.CompletedTask
            Try
                ' Reads version resources from the assembly file's location, so this can throw if
                ' the location cannot be read. Such a failure is reported and returned as a failed
                ' result by the Catch below.
                Dim winVerInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)
                Dim appVersion As New ApplicationVersion()
                appVersion.AssemblyVersion = My.Application.Info.Version
                appVersion.InformationVersion = winVerInfo.ProductVersion
                appVersion.FileVersion = winVerInfo.FileVersion

                ___BRDebug.ExitMethod2(DebugMode.On, "", "GetApplicationVersion", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 77)
                Return New ObjectResult(Of ApplicationVersion)(appVersion)

            Catch ex As Exception
                ___BRDebug.ReportError("failed to return version", ex, True)
                ___BRDebug.ExitMethod2(DebugMode.On, "failed", "GetApplicationVersion", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 82)
                Return New ObjectResult(Of ApplicationVersion)(ex)
            End Try
        End Function

        ''' <summary>
        ''' Subscribes the calling connection to engine event groups. It first makes sure the
        ''' player-host cache is populated, so that later calls to GetMyMediaPlayer can resolve
        ''' players.
        ''' </summary>
        Public Overrides Async Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
            Dim mediaEngine As MediaEngine
            Dim debugState As DebugMode = DebugMode.On
            ___BRDebug.EnterMethod2(debugState, "", "MediaEngineStartEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 103)

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.On, "not logged in", "MediaEngineStartEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 106)
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            End If

            mediaEngine = GetMyMediaEngine()
            If mediaEngine Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.On, "No media engine found", "MediaEngineStartEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 113)
                Return New BooleanResult(False, MediaResources.NoMediaEngineFoundText)
            End If

            ' This is the shared cache on WebServiceHost, so it is filled once for all connections
            ' rather than once per hub instance.
            Dim mediaPlayerHostCache = WebServiceHost.MediaPlayerHostCache

            ' The cache is populated only when empty. Each player is wrapped in a host with engine
            ' reference -1 and keyed by its own reference, which is the key GetMyMediaPlayer looks
            ' up.
            If Not mediaPlayerHostCache.Any() Then
                For Each mediaPlayer In mediaEngine.MediaPlayers.Players.Values
                    Dim mediaPlayerHost = New MediaPlayerHost(Of EngineHostManager)(-1, mediaPlayer)
                    mediaPlayerHostCache.Add(mediaPlayer.Reference, mediaPlayerHost)
                Next
            End If

            Try
                ' Every connection joins the normal event group for engine reference -1. The name
                ' comes from SharedFn, with the second argument selecting the normal group or the
                ' rapid position group.
                Await Me.Groups.Add(Me.Context.ConnectionId, SharedFn.GetMediaEngineGroupName(-1, False))
                ' The rapid position group is joined only on request, so clients that do not ask
                ' for frequent position updates do not receive them.
                If rapidPositionUpdates Then
                    Await Me.Groups.Add(Me.Context.ConnectionId, SharedFn.GetMediaEngineGroupName(-1, True))
                End If

                ___BRDebug.ExitMethod2(DebugMode.On, "", "MediaEngineStartEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 138)
                Return New BooleanResult(True)
            Catch ex As Exception
                ___BRDebug.ExitMethod2(DebugMode.On, "Failed " & ex.Message, "MediaEngineStartEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 142)
                Return New BooleanResult(False, ex)
            End Try

        End Function

        ''' <summary>
        ''' Removes the calling connection from the groups joined by MediaEngineStartEvents. The
        ''' player-host cache is left as it is.
        ''' </summary>
        Public Overrides Async Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
            Dim debugState As DebugMode = DebugMode.On
            ___BRDebug.EnterMethod2(debugState, "", "MediaEngineStopEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 151)

            If Not IsAuthenticated() Then
                ___BRDebug.ExitMethod2(DebugMode.On, "not logged in", "MediaEngineStopEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 154)
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            End If

            ' Must match the -1 used when joining, otherwise the group names would differ and the
            ' connection would stay subscribed.
            Dim engineReference As Integer = -1

            Try
                ' The rapid group is left only when the flag is set. A caller that joined with
                ' rapid updates but stops with False stays in the rapid group.
                Await Me.Groups.Remove(Me.Context.ConnectionId, SharedFn.GetMediaEngineGroupName(engineReference, False))
                If rapidPositionUpdates Then
                    Await Me.Groups.Remove(Me.Context.ConnectionId, SharedFn.GetMediaEngineGroupName(engineReference, True))
                End If

                ___BRDebug.ExitMethod2(DebugMode.On, "", "MediaEngineStopEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 168)
                Return New BooleanResult(True)
            Catch ex As Exception
                ___BRDebug.ExitMethod2(DebugMode.On, "Failed " & ex.Message, "MediaEngineStopEvents", "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\EngineHostManager.vb", 172)
                Return New BooleanResult(False, ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns a successful result holding an empty list, since no encoder states are gathered
        ''' here.
        ''' </summary>
        Public Overrides Async Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String)))
            Await Task.CompletedTask
            Dim encoderStates As New List(Of String)
            Return New ObjectResult(Of List(Of String))(encoderStates)
        End Function

    End Class
End Namespace

Imports System.ComponentModel
Imports System.Net.Http
Imports System.Security.AccessControl
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.WPF
Imports GaldeLio.SmoothStream6
Imports Grpc.Core
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.Web.WebView2.Core
Imports NAudio.CoreAudioApi
Imports Newtonsoft.Json
Imports System.Net.WebSockets
Imports System.Security.Cryptography

Partial Public Class Application
    Inherits System.Windows.Application
    Implements ComponentModel.INotifyPropertyChanged
    Implements MyriadDatabaseCore6.IAppCallback

    ' Properties
#Region "Properties"

#End Region          ' Properties

    ' Public Functions
#Region "Public Functions"


#End Region          ' Public Functions

#Region "Shared Functions"

    ''' <summary>
    ''' Builds the application-wide media engine and publishes it to Me.MediaEngine only after every
    ''' step has succeeded, so any failure returns False and leaves the current engine as it was.
    ''' Settings come either from a fixed four-player layout or from the named profile. Next the
    ''' SmoothStream library is initialised, then players and recorders are created. For remote
    ''' players a gRPC callback listener is also started, and it is shut down again if later
    ''' creation fails.
    ''' </summary>
    Friend Async Function CreateSharedMediaEngineAsync(profileName As String, appType As MediaEngineSettings.LoadProfileAppTypeEnum, createPlayerType As MediaEngine.PlayerTypeEnum, remoteMediaEngineAddress As String) As Task(Of Boolean)

        Dim sharedMediaEngine As MediaEngine

        Try

#If TRACE Then
            Append("Application::CreateSharedMediaEngine", DebugMode)
#End If

            ' In Visual Basic a Nothing string compares equal to "", so a missing profile name is
            ' rejected here as well as an empty one.
            If profileName = "" Then
                ReportError(MediaResources.LoadingTheMediaEngineBecauseNoProfileWasSuppliedErrorText, Nothing, Me.SuppressApplicationMessageBoxes)
#If TRACE Then
                Debug_ExitMethod("no profileName")
#End If
                Return False
            End If

            ' Create a Media Engine
            sharedMediaEngine = New MediaEngine With
            {
                .ResolveMediaLocationAsync = AddressOf Me.ResolveMediaLocationAsync
            }

            With sharedMediaEngine

                ' The transport is chosen from the port text in the address: "host:9180" selects
                ' SignalR, while "host:9181" or an empty address falls back to gRPC. IndexOf must
                ' be above 0, so a match at the very start of the string does not count.
                If remoteMediaEngineAddress > "" AndAlso remoteMediaEngineAddress.IndexOf($":{ToInvariantString(9180)}", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                    .RemoteEngineType = MediaEngineRemote.EngineTypeEnum.SignalR
                Else
                    .RemoteEngineType = MediaEngineRemote.EngineTypeEnum.Grpc
                End If

                ' Azure stations skip LoadProfile entirely and get settings built in code, with
                ' four players and manual player assignment.
                If Me._IsAzureStation = True Then
                    .ProfileName = profileName
                    .Settings = New MediaEngineSettings(4, 4)
                    With .Settings
                        .ProfileName = profileName
                        .ApplicationType = appType
                        .ManualPlayerAssignment = True
                        .NumberPlayers = 4

                        For loop1 = 1 To 4
                            Dim player As PlayerSettings = .Players(loop1)
                        Next loop1
                    End With
                Else
                    ' And state that we are NOT going to create all the player just yet (This is done by the individual apps later on.)
                    Dim numberOfPlayersToLoad As Integer = 0
                    Dim numberOfPlayersToCreate As Integer = 0
                    ' A failed profile load returns before anything is started, so there is
                    ' nothing to clean up at this point.
                    If .LoadProfile(appType, profileName, "", numberOfPlayersToLoad, numberOfPlayersToCreate, Me.SuppressApplicationMessageBoxes) = False Then
#If TRACE Then
                        Debug_ExitMethod("mediaEngine failed to load Profile")
#End If
                        Return False
                    End If
                End If

                ' None is not a usable player type, so NAudio is the default; the resolved value
                ' is what later gets stored in EngineType.
                If createPlayerType = MediaEngine.PlayerTypeEnum.None Then

                    createPlayerType = MediaEngine.PlayerTypeEnum.NAudio

                End If

                .RemoteEngineAddress = remoteMediaEngineAddress
                .ApplicationGuid = DirectCast(_PlayoutSettings, PlayoutSettingsCore).Guid
                .StationId = -1

                ' This must run after the settings are loaded or built, because it reads the
                ' SmoothStream debug mode from .Settings. Unlike most failures here, this one is
                ' reported using CmdLineSilent.
                Try
                    SmoothStreamMethods.InitialiseSmxLibrary(.Settings.SmoothStream.SSDebugMode)
                Catch ex As Exception
                    ReportError(MediaEngineResources.InitialiseSmxLibraryFailedErrorText, ex, Me.CmdLineSilent)
#If TRACE Then
                    Debug_ExitMethod("Failed")
#End If
                    Return False
                End Try


                ' Remote players need a listener to call back into this engine.
                ' EngineCallbackHostGrpc wraps the new engine and serves it on all interfaces at
                ' port 9182. It is started before CreatePlayersAsync so it is already listening
                ' when the remote players are set up.
                If createPlayerType = MediaEngine.PlayerTypeEnum.Remote Then

                    Try

                        Dim serveroptions As List(Of ChannelOption) = MyriadMediaEngineCore6.MediaEngCoreShared.GetGrpcOptions(MediaEngCoreShared.GetGrpcOptionsEnum.ForServer)

                        _SharedCallbackHostGrpcServer = New Grpc.Core.Server(serveroptions)
                        Dim svc As New EngineCallbackHostGrpc(sharedMediaEngine)
                        _SharedCallbackHostGrpcServer.Services.Add(MyriadCoreGrpc6.MediaEngineCallback.BindService(svc))
                        _SharedCallbackHostGrpcServer.Ports.Add(New ServerPort("0.0.0.0", 9182, ServerCredentials.Insecure))

                        _SharedCallbackHostGrpcServer.Start()

                    Catch ex As Exception
                        ReportError(MediaEngineResources.StartingMediaEngineGRPCListenerFailedErrorText, ex, Me.CmdLineSilent)
#If TRACE Then
                        Debug_ExitMethod("Failed")
#End If
                        Return False
                    End Try


                End If

                ' If CreatePlayersAsync returns Nothing, ?.Result gives a null Boolean and the
                ' comparison is not True, so this branch treats a Nothing result as success.
                If (Await .CreatePlayersAsync(createPlayerType, Me.SuppressApplicationMessageBoxes))?.Result = False Then
#If TRACE Then
                    Debug_ExitMethod("mediaEngine failed to create it's players")
#End If
                    ' The listener started above is shut down and the field cleared, so a failed
                    ' attempt leaves no server running and no stale reference behind.
                    If createPlayerType = MediaEngine.PlayerTypeEnum.Remote AndAlso _SharedCallbackHostGrpcServer IsNot Nothing Then
                        Await _SharedCallbackHostGrpcServer.ShutdownAsync()
                        _SharedCallbackHostGrpcServer = Nothing
                    End If
                    Return False
                End If

                ' Recorders are created only after the players exist; a failure unwinds the gRPC
                ' listener the same way as a player failure does.
                If .CreateRecorders(Me.SuppressApplicationMessageBoxes) = False Then
#If TRACE Then
                    Debug_ExitMethod("mediaEngine failed to create it's recorders")
#End If
                    If createPlayerType = MediaEngine.PlayerTypeEnum.Remote AndAlso _SharedCallbackHostGrpcServer IsNot Nothing Then
                        Await _SharedCallbackHostGrpcServer.ShutdownAsync()
                        _SharedCallbackHostGrpcServer = Nothing
                    End If
                    Return False
                End If

                Me.EngineType = createPlayerType

                ' Handlers are attached only once creation has succeeded, so an engine that is
                ' abandoned part-way never raises events into the application.
                AddHandler .NewPlayLogsAvailableEvent, AddressOf NewPlayLogsAvailableEvent
                AddHandler .PreviewActionEvent, AddressOf HandleMediaEnginePreviewActionEvent
                AddHandler .ActionEvent, AddressOf HandleMediaEngineActionEvent

            End With

            ' The engine is published only at the very end; a failure at any earlier step leaves
            ' the previous Me.MediaEngine untouched.
            Me.MediaEngine = sharedMediaEngine

#If TRACE Then
            Debug_ExitMethod()
#End If
            Return True

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Builds a separate engine for one station from the shared settings' profile name plus a
    ''' filename suffix, and returns it to the caller instead of storing it. It always uses NAudio
    ''' players and sets up no remote transport, gRPC listener or SmoothStream initialisation. Any
    ''' failure returns Nothing.
    ''' </summary>
    Friend Async Function CreateDedicatedMediaEngineAsync(appType As MediaEngineSettings.LoadProfileAppTypeEnum, settingsFilenameSuffix As String, [station] As MyriadDatabaseCore6.StationInfo) As Task(Of MediaEngine)

        Dim dedicatedMediaEngine As MediaEngine

        Try

#If TRACE Then
            Append("Application::CreateDedicatedMediaEngine", DebugMode)
#End If

            ' SharedSettings is checked for Nothing first so that reading ProfileName cannot
            ' throw.
            If My.Application.SharedSettings Is Nothing OrElse My.Application.SharedSettings.ProfileName = "" Then
                ReportError(MediaResources.LoadingTheMediaEngineBecauseNoProfileWasSuppliedErrorText, Nothing, Me.SuppressApplicationMessageBoxes)
#If TRACE Then
                Debug_ExitMethod("no profileName")
#End If
                Return Nothing
            End If

            ' Create a Media Engine
            dedicatedMediaEngine = New MediaEngine With
            {
                .ResolveMediaLocationAsync = AddressOf Me.ResolveMediaLocationAsync
            }

            With dedicatedMediaEngine

                ' A PlayoutFex station loads 6 players and creates 6; any other station type loads
                ' 4 players and creates 12.
                Dim numberOfPlayersToLoad = If(station.StationType = EnumLib.StationTypes.PlayoutFex, 6, 4)
                Dim numberOfPlayersToCreate = If(station.StationType = EnumLib.StationTypes.PlayoutFex, 6, 12)

                If .LoadProfile(appType, My.Application.SharedSettings.ProfileName, settingsFilenameSuffix, numberOfPlayersToLoad, numberOfPlayersToCreate, Me.SuppressApplicationMessageBoxes) = False Then
#If TRACE Then
                    Debug_ExitMethod("mediaEngine failed to load Profile")
#End If
                    Return Nothing
                End If

                Dim dedicatedMediaEngineType As MediaEngine.PlayerTypeEnum = MediaEngine.PlayerTypeEnum.NAudio

                .ApplicationGuid = DirectCast(_PlayoutSettings, PlayoutSettingsCore).Guid

                ' As in the shared engine, a Nothing result from CreatePlayersAsync does not count
                ' as a failure here.
                If (Await .CreatePlayersAsync(dedicatedMediaEngineType, Me.SuppressApplicationMessageBoxes))?.Result = False Then
#If TRACE Then
                    Debug_ExitMethod("mediaEngine failed to create it's players")
#End If
                    Return Nothing
                End If

                If .CreateRecorders(Me.SuppressApplicationMessageBoxes) = False Then
#If TRACE Then
                    Debug_ExitMethod("mediaEngine failed to create it's recorders")
#End If
                    Return Nothing
                End If

                ' These are the same handlers the shared engine uses, so each handler gets events
                ' from every engine and has only the sender to tell them apart.
                AddHandler .NewPlayLogsAvailableEvent, AddressOf NewPlayLogsAvailableEvent
                AddHandler .PreviewActionEvent, AddressOf HandleMediaEnginePreviewActionEvent
                AddHandler .ActionEvent, AddressOf HandleMediaEngineActionEvent

            End With

#If TRACE Then
            Debug_ExitMethod()
#End If

            Return dedicatedMediaEngine

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Both engines are given this method as their media resolver. It ignores the sender and passes
    ''' the item, together with DirectoryDatabase, to the shared database lookup.
    ''' </summary>
    Public Async Function ResolveMediaLocationAsync(sender As MediaPlayerBase, item As MediaItem) As Task

        Await MyriadDatabaseCore6.DbCoreShared.ResolveMediaItemLocationAsync(item, DirectoryDatabase)

    End Function

    ' We should use this instead of CrossThreadAccess - which should not be used now.
    Private Async Sub HandleMediaEnginePreviewActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
        Try
            ' Processing continues only for Ended actions that come with both a player and event
            ' arguments. If e is Nothing, the OrElse stops the check before e.Action is read.
            If player Is Nothing Or e Is Nothing OrElse e.Action <> MediaPlayerState.PlayerEventArgs.ActionEnum.Ended Then Return
            Try

                ' With auto-close turned off, a voice-by-tracking item that has no log reference
                ' (0) is paused instead of being left to end. Handled is set before the first
                ' Await, and an Async Sub runs synchronously up to that point, so the code raising
                ' the event sees the flag when the handler returns. Any error from the pause is
                ' swallowed here, so it does not escape the Async Sub.
                If (Not PlayoutSettings.MediaEngineConnection.AutoCloseManuallyPlayedSongs) AndAlso (e.LogReference = 0) AndAlso (e.MediaItem.ItemType = MediaItemTypes.VoiceByTracking) Then
                    e.Handled = True
                    Await player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.None)
                End If

            Catch ex As Exception
            End Try

        Finally

        End Try


    End Sub

#End Region          ' Shared Functions

End Class

Option Explicit On
Option Strict On

Imports GaldeLio.MyriadCoreGrpc6.MediaEngine
Imports GaldeLio.MyriadMediaEngineCore6
Imports Grpc.Core
Imports Newtonsoft.Json
Imports System.Threading

Namespace Connections.GrpcConnections

Partial Public Class EngineHostManagerGrpc
    Inherits MediaEngineBase

#Region "ParameterType"

#Region "Private Variables"

    ''' <summary>
    ''' Engine whose players and settings every RPC in this class reads or changes; it is set once
    ''' by the constructor and may be Nothing, which the engine-level RPCs report as NotFound.
    ''' </summary>
    Private _Engine As MediaEngine
    ''' <summary>
    ''' Gate checked at the start of most RPCs here: when False they throw Unauthenticated before
    ''' touching the engine. It starts True, so calls pass unless something sets it to False.
    ''' </summary>
    Private _IsAuthenticated As Boolean = True

#End Region

#Region "EventStreamClients"

    ''' <summary>
    ''' Shared by all instances. With an initial count of 1, at most one caller holds it at a time,
    ''' which serialises access to the shared client list below.
    ''' </summary>
    Private Shared ReadOnly EventStreamClientsSemaphore As New SemaphoreSlim(1)
    ''' <summary>
    ''' Shared across every instance of this class, not per engine, so any code that changes it
    ''' should first wait on the semaphore above and release it afterwards.
    ''' </summary>
    Private Shared ReadOnly EventStreamClients As New List(Of MediaEngineGrpcClient)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Keeps the engine reference for all later RPCs; the base constructor runs first and receives
    ''' no arguments.
    ''' </summary>
    Public Sub New(engine As MediaEngine)
        MyBase.New()
        _Engine = engine
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Single accessor for the stored engine, so the RPCs read it the same way and each one checks
    ''' it for Nothing itself.
    ''' </summary>
    Protected Function GetMyMediaEngine() As MediaEngine
        Return _Engine
    End Function

    ''' <summary>
    ''' Looks up a player by its integer reference. TryGetValue leaves player as Nothing when the
    ''' key is absent, so a missing reference returns Nothing instead of throwing, and callers turn
    ''' that into an OutOfRange status.
    ''' </summary>
    Protected Function GetMyMediaPlayer(playerReference As Integer) As MediaPlayerBase
        Dim player As MediaPlayerBase = Nothing
        _Engine.MediaPlayers.Players.TryGetValue(playerReference, player)
        Return player
    End Function

#End Region

#End Region

#Region "Overrides of MediaEngineBase"

#Region "Engine Managementt"

    ''' <summary>
    ''' Checks run in a fixed order: the log entry, then authentication, then engine presence. Each
    ''' exit path writes ExitMethod2 before it throws or returns, so every entry log is paired with
    ''' an exit log. The count comes straight from the engine's player collection.
    ''' </summary>
    Public Overrides Function GetNumberPlayers(request As GaldeLio.MyriadCoreGrpc6.NoArgs, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GIntegerResult)
        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "GetNumberPlayers"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim engine = GetMyMediaEngine()

        If engine Is Nothing Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "No media engine found", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.NotFound, My.Resources.MediaResources.NoMediaEngineFoundText))
        End If

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)
        Return Task.FromResult(New GaldeLio.MyriadCoreGrpc6.GIntegerResult With {
                               .Result = engine.MediaPlayers.NumberPlayers})
    End Function

    ''' <summary>
    ''' Needs no authentication. It gathers three version strings: the assembly version from
    ''' My.Application, plus the product and file versions read from the file at ResourceAssembly's
    ''' location.
    ''' </summary>
    Public Overrides Function GetApplicationVersion(request As GaldeLio.MyriadCoreGrpc6.NoArgs, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GetVersionResponse)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "GetApplicationVersion"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

        Try

            ' Reads the version resource of the file on disk. A missing location or file ends up
            ' in the Catch below.
            Dim vInfo = FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)

            Dim result = New GaldeLio.MyriadCoreGrpc6.GetVersionResponse With {
                .AssemblyVersion = My.Application.Info.Version.ToString,
                .InformationVersion = vInfo.ProductVersion,
                .FileVersion = vInfo.FileVersion
            }

            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

            Return Task.FromResult(result)

        Catch ex As Exception
            ' Failures are logged with the exception, then re-raised as Internal with the full
            ' exception text, so the client receives the stack trace as the status detail.
            ___BRDebug.ReportError("failed to return version", ex, True)
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "failed", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Internal, ex.ToString))

        End Try

    End Function

    ''' <summary>
    ''' Needs no authentication and no engine, and always reports the Grpc engine type, whatever the
    ''' engine's state.
    ''' </summary>
    Public Overrides Function GetApplicationInformation(request As GaldeLio.MyriadCoreGrpc6.NoArgs, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GetApplicationInformationResult)

        Return Task.FromResult(New GaldeLio.MyriadCoreGrpc6.GetApplicationInformationResult With {.EngineType =
            GaldeLio.MyriadCoreGrpc6.GetApplicationInformationResult.Types.EngineTypeEnum.Grpc
                               })
    End Function

    ''' <summary>
    ''' Only the authentication gate applies. The name comes from the process environment, not from
    ''' the engine.
    ''' </summary>
    Public Overrides Function GetMachineName(request As GaldeLio.MyriadCoreGrpc6.NoArgs, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GStringResult)

        If Not _IsAuthenticated Then
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Return Task.FromResult(New GaldeLio.MyriadCoreGrpc6.GStringResult With {.Result = Environment.MachineName})
    End Function

    Public Overrides Function GetProfileName(request As GaldeLio.MyriadCoreGrpc6.NoArgs, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GStringResult)

        ' Needs only authentication, not an engine.
        If Not _IsAuthenticated Then
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        ' Null-conditional access means a missing application object or settings object yields
        ' Nothing here instead of throwing at this line.
        Dim result = New GaldeLio.MyriadCoreGrpc6.GStringResult With
            {
                .Result = My.Application?.EngineHostSettings?.ProfileName
            }

        Return Task.FromResult(result)
    End Function

    ''' <summary>
    ''' Same gate sequence as GetNumberPlayers: authentication, then engine presence, each logging
    ''' its exit before throwing.
    ''' </summary>
    Public Overrides Function GetMediaEngineInstanceGuid(request As GaldeLio.MyriadCoreGrpc6.NoArgs, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GStringResult)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "GetMediaEngineInstanceGuid"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim engine = GetMyMediaEngine()

        If engine Is Nothing Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, My.Resources.MediaResources.NoMediaEngineFoundText, DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.NotFound, My.Resources.MediaResources.NoMediaEngineFoundText))
        End If

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

        ' Guid.ToString with no format gives the hyphenated 36-character form, so clients receive
        ' a stable textual identifier of this engine instance.
        Dim result = New GaldeLio.MyriadCoreGrpc6.GStringResult With
            {
                .Result = engine.InstanceGuid.ToString
            }

        Return Task.FromResult(result)

    End Function

    ''' <summary>
    ''' Sends the whole settings object as JSON text, not as typed protobuf fields, so the client
    ''' has to deserialize it into a matching shape.
    ''' </summary>
    Public Overrides Function GetMediaEngineSettings(request As GaldeLio.MyriadCoreGrpc6.NoArgs, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GetMediaEngineSettingsResult)
        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "GetMediaEngineSettings"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim engine = GetMyMediaEngine()

        If engine Is Nothing Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, My.Resources.MediaResources.NoMediaEngineFoundText, DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.NotFound, My.Resources.MediaResources.NoMediaEngineFoundText))
        End If

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

        ' Newtonsoft serializes the settings' public members with default options. A member added
        ' to the settings type therefore appears in this JSON automatically.
        Dim result = New GaldeLio.MyriadCoreGrpc6.GetMediaEngineSettingsResult With {.SettingsJson =
            JsonConvert.SerializeObject(engine.Settings)}

        Return Task.FromResult(result)
    End Function

    ''' <summary>
    ''' Runs only the authentication and engine checks, then reports True. The request's contents
    ''' are not read anywhere in this method.
    ''' </summary>
    Public Overrides Function ReloadMediaEngineSettings(request As GaldeLio.MyriadCoreGrpc6.ReloadSettingsRequest, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GBooleanResult)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "ReloadMediaEngineSettings"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim engine = GetMyMediaEngine()

        If engine Is Nothing Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "No media engine found", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.NotFound, My.Resources.MediaResources.NoMediaEngineFoundText))
        End If

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)
        Return Task.FromResult(New GaldeLio.MyriadCoreGrpc6.GBooleanResult With
           {
                .Result = True
           })

    End Function

    ''' <summary>
    ''' Returns one JSON string per player, each built from a summary snapshot, not from the live
    ''' player object.
    ''' </summary>
    Public Overrides Function GetPlayersState(request As GaldeLio.MyriadCoreGrpc6.NoArgs, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GetPlayersStateResult)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "GetPlayersState"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        Dim engine = GetMyMediaEngine()

        If engine Is Nothing Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "No media engine found", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.NotFound, My.Resources.MediaResources.NoMediaEngineFoundText))
        End If

        Dim result = New GaldeLio.MyriadCoreGrpc6.GetPlayersStateResult()

        ' Reads players by key from 1 through Count, so it relies on player references being
        ' numbered contiguously from 1. For example, with three players the keys 1, 2 and 3 are
        ' fetched, and a gap in the numbering would raise a lookup error.
        With engine.MediaPlayers
            For index = 1 To .Players.Count
                ' A new summary object for each player keeps the snapshots independent.
                ' ReadFromPlayer copies the player's state into it, and that snapshot is what gets
                ' serialized and appended.
                Dim playerState = New MediaPlayerSummaryState
                playerState.ReadFromPlayer(.Players(index))
                result.PlayerStateJsons.Add(JsonConvert.SerializeObject(playerState))
            Next
        End With

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, "", DEBUG_PROCEDURE_NAME)
        Return Task.FromResult(result)
    End Function

#End Region

#Region "Player Management overrides"

    ''' <summary>
    ''' Shares its structure with the other player setters here: authentication check, player lookup
    ''' by reference, one property assignment, then an unconditional True result. An unknown
    ''' reference throws OutOfRange and leaves no player changed.
    ''' </summary>
    Public Overrides Function SetPreviewMode(request As GaldeLio.MyriadCoreGrpc6.SetPreviewModeRequest, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GBooleanResult)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "SetPreviewMode"
        ' Uses null-conditional access so the entry log does not throw when request is Nothing.
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, $"Player: {request?.PlayerReference}, PreviewMode: {request?.PreviewMode}", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request
            Dim mediaPlayer = GetMyMediaPlayer(.PlayerReference)

            If mediaPlayer Is Nothing Then
                ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Player not found {.PlayerReference}", DEBUG_PROCEDURE_NAME)
                Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
            End If

            ' Assigns the requested preview flag directly to the player. Any validation or side
            ' effect lives in the player's property setter.
            mediaPlayer.PreviewMode = .PreviewMode
        End With

        Dim result = True

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Result:{result}", DEBUG_PROCEDURE_NAME)
        Return Task.FromResult(New GaldeLio.MyriadCoreGrpc6.GBooleanResult With
           {
                .Result = result
           })
    End Function

    ''' <summary>
    ''' Updates two player properties from one request; both are assigned only after the player is
    ''' found.
    ''' </summary>
    Public Overrides Function SetPlayerIsDucked(request As GaldeLio.MyriadCoreGrpc6.SetDuckedRequest, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GBooleanResult)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "SetPlayerIsDucked"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, $"Player: {request?.PlayerReference}, Set ducked: {request?.IsDucked} {request?.DuckedScaleFactor}", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request
            Dim mediaPlayer = GetMyMediaPlayer(.PlayerReference)

            If mediaPlayer Is Nothing Then
                ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Player not found {.PlayerReference}", DEBUG_PROCEDURE_NAME)
                Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
            End If

            ' The scale factor is assigned before the ducked flag, so whatever the flag's setter
            ' does already sees the new factor.
            mediaPlayer.DuckedVolumeScaleFactor = .DuckedScaleFactor
            mediaPlayer.PlayerIsDucked = .IsDucked
        End With

        Dim result = True

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Result:{result}", DEBUG_PROCEDURE_NAME)
        Return Task.FromResult(New GaldeLio.MyriadCoreGrpc6.GBooleanResult With
           {
                .Result = result
           })
    End Function

    ''' <summary>
    ''' Sets the player's live volume only; the default volume is handled by SetDefaultVolume below.
    ''' </summary>
    Public Overrides Function SetCurrentVolume(request As GaldeLio.MyriadCoreGrpc6.SetVolumeRequest, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GBooleanResult)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "SetCurrentVolume"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, $"Player: {request?.PlayerReference}, Volume: {request?.NewVolume}", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request
            Dim mediaPlayer = GetMyMediaPlayer(.PlayerReference)

            If mediaPlayer Is Nothing Then
                ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Player not found {.PlayerReference}", DEBUG_PROCEDURE_NAME)
                Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
            End If

            ' CSng narrows the request value to Single. Values without an exact Single form, such
            ' as 0.1, are rounded to the nearest Single before the player receives them.
            mediaPlayer.CurrentVolume = CSng(.NewVolume)
        End With

        Dim result = True

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Result:{result}", DEBUG_PROCEDURE_NAME)
        Return Task.FromResult(New GaldeLio.MyriadCoreGrpc6.GBooleanResult With
           {
                .Result = result
           })
    End Function

    ''' <summary>
    ''' Same flow as SetCurrentVolume, but writes the player's DefaultVolume. The same rounding to
    ''' Single applies.
    ''' </summary>
    Public Overrides Function SetDefaultVolume(request As GaldeLio.MyriadCoreGrpc6.SetVolumeRequest, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GBooleanResult)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "SetDefaultVolume"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, $"Player: {request?.PlayerReference}, Volume: {request?.NewVolume}", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request
            Dim mediaPlayer = GetMyMediaPlayer(.PlayerReference)

            If mediaPlayer Is Nothing Then
                ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Player not found {.PlayerReference}", DEBUG_PROCEDURE_NAME)
                Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
            End If

            mediaPlayer.DefaultVolume = CSng(.NewVolume)
        End With

        Dim result = True

        ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Result:{result}", DEBUG_PROCEDURE_NAME)
        Return Task.FromResult(New GaldeLio.MyriadCoreGrpc6.GBooleanResult With
           {
                .Result = result
           })
    End Function

    ''' <summary>
    ''' Returns the player's active loop as JSON text, serialized from its current state.
    ''' </summary>
    Public Overrides Function GetActiveLoop(request As GaldeLio.MyriadCoreGrpc6.GetActiveLoopRequest, context As ServerCallContext) As Task(Of GaldeLio.MyriadCoreGrpc6.GetActiveLoopResponse)

        Const DEBUG_LEVEL As DebugMode = DebugMode.Informational
        Const DEBUG_PROCEDURE_NAME As String = "GetActiveLoop"
        ___BRDebug.EnterMethod2(DEBUG_LEVEL, $"Player: {request?.PlayerReference}", DEBUG_PROCEDURE_NAME)

        If Not _IsAuthenticated Then
            ___BRDebug.ExitMethod2(DEBUG_LEVEL, "not logged in", DEBUG_PROCEDURE_NAME)
            Throw New RpcException(New Status(StatusCode.Unauthenticated, My.Resources.GeneralResources.NotLoggedInText))
        End If

        With request
            Dim mediaPlayer = GetMyMediaPlayer(.PlayerReference)

            ' The player lookup sits outside the Try, so a missing player surfaces as OutOfRange.
            ' Only serialization failures are mapped to Unknown further down.
            If mediaPlayer Is Nothing Then
                ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Player not found {.PlayerReference}", DEBUG_PROCEDURE_NAME)
                Throw New RpcException(New Status(StatusCode.OutOfRange, My.Resources.MediaEngineResources.PlayerNotFoundText))
            End If

            ' Serialization happens inside the Try, so any exception thrown while reading State or
            ' ActiveLoop, or while converting to JSON, is caught and reported as a status instead
            ' of escaping.
            Try
                Dim result As New GaldeLio.MyriadCoreGrpc6.GetActiveLoopResponse With
                    {
                        .MediaLoopTimingJson = JsonConvert.SerializeObject(mediaPlayer.State.ActiveLoop)
                    }

                ' Interpolating the message calls its ToString, so the log records the whole
                ' response, including the loop JSON.
                ___BRDebug.ExitMethod2(DEBUG_LEVEL, $"Result:{result}", DEBUG_PROCEDURE_NAME)
                Return Task.FromResult(result)

            Catch ex As Exception
                ___BRDebug.ExitMethod2(DEBUG_LEVEL, "Failed", DEBUG_PROCEDURE_NAME)
                ' Sends the full exception text as the status detail, under Unknown instead of the
                ' Internal code used by GetApplicationVersion.
                Throw New RpcException(New Status(StatusCode.Unknown, ex.ToString))
            End Try

        End With

    End Function


#End Region

#End Region

End Class

End Namespace

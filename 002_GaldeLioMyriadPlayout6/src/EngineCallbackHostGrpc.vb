' Receives gRPC callbacks from a remote media engine and hands each one to the local proxy of the
' player it names. The engine given to the constructor is the only shared state; each per-player
' handler looks up `request.PlayerReference` in the remote client's player table and passes on the
' JSON payload, after deserializing it into the engine's own event type. Most handlers report
' failure inside the reply message through `ExceptionMessage` and `ExceptionTypeName` rather than
' by throwing. The version query instead throws an `RpcException`. The fallback, terminating and
' play-log handlers have no catch, so their errors reach the gRPC layer.
Imports GaldeLio
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState

''' <summary>
''' Server side of the `MediaEngineCallback` service; the gRPC host calls these overrides, and none
''' of them call each other.
''' </summary>
Public Class EngineCallbackHostGrpc
    Inherits MediaEngineCallback.MediaEngineCallbackBase

#Region "Ctor/Init"

    ''' <summary>
    ''' Engine whose `RemoteMediaEngineClient` owns the player table and the events raised here.
    ''' Most handlers reach it through `?.`, but `FallbackListStateChanged`, `ServerTerminating` and
    ''' `SettingsChanged` dereference it directly.
    ''' </summary>
    Private _Engine As MyriadMediaEngineCore6.MediaEngine

    ''' <summary>
    ''' Keeps the engine reference only; nothing is looked up until a callback arrives.
    ''' </summary>
    Public Sub New(engine As MyriadMediaEngineCore6.MediaEngine)
        _Engine = engine
    End Sub
#End Region


#Region "Event Callbacks"

    ''' <summary>
    ''' Forwards a changed media item to the named player. A found player gives `Result = True`. An
    ''' unknown player leaves `Result` at its default False and sets only the not-found message. An
    ''' exception gives False plus the exception text and type name.
    ''' </summary>
    Public Overrides Function MediaItemChanged(request As ItemChangedRequest, context As Grpc.Core.ServerCallContext) As Task(Of GBooleanResult)

        ' The disposable scope logs the player reference and raw JSON on entry and closes the log
        ' scope on every return path.
        Using _BRDebug.EnterMethod($"{request.PlayerReference}:{request.MediaItemJson}")

            Try
                Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing

                ' If `_Engine` or `RemoteMediaEngineClient` is Nothing, the `?.` chain yields a
                ' Nothing Boolean, which `If` treats as False, so the not-found branch runs.
                ' `RemoteMediaPlayers` itself is not null-checked.
                If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
                    player.MediaItemChanged(JsonConvert.DeserializeObject(Of MediaItem)(request.MediaItemJson))
                    Return Task.FromResult(New GBooleanResult With {.Result = True})
                Else
                    Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
                End If
            Catch ex As Exception
                ' `ex.ToString` carries the stack trace across the wire, not just the message.
                Return Task.FromResult(New GBooleanResult With {.Result = False, .ExceptionMessage = ex.ToString, .ExceptionTypeName = ex?.GetType?.Name})
            Finally
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Same lookup-and-forward pattern for a cue notification, but its catch fills only
    ''' `ExceptionMessage` and leaves `ExceptionTypeName` empty.
    ''' </summary>
    Public Overrides Function ItemCued(request As ItemCuedRequest, context As Grpc.Core.ServerCallContext) As Task(Of GBooleanResult)

        Using _BRDebug.EnterMethod($"{request.PlayerReference}:{request.InfoJson}")

            Try
                Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing

                If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
                    player.ItemCued(JsonConvert.DeserializeObject(Of ItemCuedEventArgs)(request.InfoJson))
                    Return Task.FromResult(New GBooleanResult With {.Result = True})
                Else
                    Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
                End If
            Catch ex As Exception
                Return Task.FromResult(New GBooleanResult With {.Result = False, .ExceptionMessage = ex.ToString})
            Finally
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Asks the player whether it will handle an action before the action runs, and returns that
    ''' answer as `Handled`. Not found or failed both return `Handled` at its default False, plus a
    ''' message.
    ''' </summary>
    Public Overrides Function PreviewAction(request As MyriadCoreGrpc6.ActionRequest, context As Grpc.Core.ServerCallContext) As Task(Of HandledResult)

        Using _BRDebug.EnterMethod($"{request.PlayerReference}:{request.PlayerEventArgsJson}")

            Try
                Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing

                If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
                    Dim eventArgs = JsonConvert.DeserializeObject(Of PlayerEventArgs)(request.PlayerEventArgsJson)
                    Dim wasHandled = player.PreviewAction(eventArgs)
                    ' Logs the player's decision so the preview outcome can be traced alongside
                    ' the JSON logged on entry.
                    _BRDebug.Append($"wasHandled: {wasHandled.ToString}")
                    Return Task.FromResult(New HandledResult With {.Handled = wasHandled})
                Else
                    Return Task.FromResult(New HandledResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
                End If
            Catch ex As Exception
                Return Task.FromResult(New HandledResult With {.ExceptionMessage = ex.ToString, .ExceptionTypeName = ex?.GetType?.Name})
            Finally
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Delivers a player action. It returns `Result = True` once the player has been called,
    ''' whatever the player did with it.
    ''' </summary>
    Public Overrides Function Action(request As MyriadCoreGrpc6.ActionRequest, context As Grpc.Core.ServerCallContext) As Task(Of GBooleanResult)

        Using _BRDebug.EnterMethod($"{request.PlayerReference}:{request.PlayerEventArgsJson}")

            Try
                Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing

                If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
                    ' The JSON is read first as the base `PlayerEventArgs` only to learn which
                    ' action it carries. A payload of "null" yields Nothing here, and the
                    ' `.Action` read below then throws into the outer catch.
                    Dim eventArgs As PlayerEventArgs = JsonConvert.DeserializeObject(Of PlayerEventArgs)(request.PlayerEventArgsJson)

                    ' For item-changed actions, the same JSON is parsed again as the derived type
                    ' so the player receives the extra list-item fields. Any parse failure is
                    ' swallowed and the base arguments are kept.
                    If eventArgs.Action = PlayerEventArgs.ActionEnum.eItemChanged Then
                        Try
                            Dim eventArgs2 As PlayerListItemChangedEventArgs = JsonConvert.DeserializeObject(Of PlayerListItemChangedEventArgs)(request.PlayerEventArgsJson)

                            If eventArgs2 IsNot Nothing Then eventArgs = eventArgs2
                        Catch ex As Exception
                        End Try
                    End If

                    player.Action(eventArgs)

                    Return Task.FromResult(New GBooleanResult With {.Result = True})
                Else
                    Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
                End If
            Catch ex As Exception
                Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = ex.ToString, .ExceptionTypeName = ex?.GetType?.Name})
            Finally
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Passes a new current volume, converted to `Single` by `CSng`. On success the reply is an
    ''' empty `GBooleanResult`, so `Result` stays False and success is shown only by an empty
    ''' `ExceptionMessage`. No debug scope is opened here.
    ''' </summary>
    Public Overrides Function CurrentVolumeChanged(request As MyriadCoreGrpc6.VolumeRequest, context As Grpc.Core.ServerCallContext) As Task(Of GBooleanResult)

        Try
            Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing

            If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
                player.CurrentVolumeChanged(CSng(request.NewVolume))

                Return Task.FromResult(New GBooleanResult)
            Else
                Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
            End If
        Catch ex As Exception
            Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = ex.ToString(), .ExceptionTypeName = ex?.GetType?.Name})
        End Try

    End Function

    ''' <summary>
    ''' Same as `CurrentVolumeChanged` but for the default volume. The success reply is again empty,
    ''' with `Result` left False.
    ''' </summary>
    Public Overrides Function DefaultVolumeChanged(request As MyriadCoreGrpc6.VolumeRequest, context As Grpc.Core.ServerCallContext) As Task(Of GBooleanResult)

        Try
            Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing

            If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
                player.DefaultVolumeChanged(CSng(request.NewVolume))

                Return Task.FromResult(New GBooleanResult)
            Else
                Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
            End If
        Catch ex As Exception
            Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = ex.ToString(), .ExceptionTypeName = ex?.GetType?.Name})
        End Try

    End Function

    ''' <summary>
    ''' Forwards position and level data deserialized as `PositionLevelChangedEventArgs`. Success
    ''' returns an empty result, and there is no entry logging.
    ''' </summary>
    Public Overrides Function PositionLevelsChanged(request As MyriadCoreGrpc6.PositionLevelsChangedRequest, context As Grpc.Core.ServerCallContext) As Task(Of GBooleanResult)

        Try
            Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing

            If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
                player.PositionLevelsChanged(JsonConvert.DeserializeObject(Of PositionLevelChangedEventArgs)(request.PositionLevelsJson))

                Return Task.FromResult(New GBooleanResult)
            Else
                Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
            End If
        Catch ex As Exception
            Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = ex.ToString(), .ExceptionTypeName = ex?.GetType?.Name})
        End Try

    End Function

    ''' <summary>
    ''' Forwards a position notification whose payload uses the `SmoothStream6` audio player's
    ''' notification type. Like the volume handlers, success leaves `Result` False.
    ''' </summary>
    Public Overrides Function PositionNotification(request As MyriadCoreGrpc6.PositionNotificationRequest, context As Grpc.Core.ServerCallContext) As Task(Of GBooleanResult)

        Using _BRDebug.EnterMethod($"{request.PlayerReference}:{request.PositionNotificationJson}")

            Try
                Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing

                If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
                    player.PositionNotification(JsonConvert.DeserializeObject(Of SmoothStream6.AudioPlayer.PositionNotification)(request.PositionNotificationJson))
                    Return Task.FromResult(New GBooleanResult)
                Else
                    Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
                End If
            Catch ex As Exception
                Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = ex.ToString, .ExceptionTypeName = ex?.GetType?.Name})
            Finally
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Reports this application's versions. The assembly version comes from `My.Application.Info`,
    ''' while the product and file versions are read from the file version info of the WPF resource
    ''' assembly's file.
    ''' </summary>
    Public Overrides Function GetCallbackApplicationVersion(request As MyriadCoreGrpc6.NoArgs, context As Grpc.Core.ServerCallContext) As Task(Of GetVersionResponse)

        Using _BRDebug.EnterMethod()
            Try
                Dim _VersionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)
                Dim _GetVersionResponse = New MyriadCoreGrpc6.GetVersionResponse With {
                    .AssemblyVersion = My.Application.Info.Version.ToString,
                    .InformationVersion = _VersionInfo.ProductVersion,
                    .FileVersion = _VersionInfo.FileVersion
                }
                ' Marks normal exit explicitly before returning the response.
                _BRDebug.ExitMethod()
                Return Task.FromResult(_GetVersionResponse)
            Catch ex As Exception
                ' Unlike the player callbacks, a failure here is logged and then raised as an
                ' `RpcException` with status Internal, so the caller sees a gRPC error rather than
                ' a message field.
                _BRDebug.ReportError("failed to return version", ex, True)
                _BRDebug.ExitMethod2("failed")
                Throw New Grpc.Core.RpcException(New Grpc.Core.Status(Grpc.Core.StatusCode.Internal, ex.ToString))
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Records whether the server's fallback media list is running by copying the flag onto the
    ''' remote client. With no catch, a missing engine or client throws to the gRPC layer.
    ''' </summary>
    Public Overrides Function FallbackListStateChanged(request As FallbackListStateChangedRequest, context As Grpc.Core.ServerCallContext) As Task(Of GVoidResult)

        Using _BRDebug.EnterMethod($"{request.IsRunning}")

            _Engine.RemoteMediaEngineClient.FallbackMediaListIsRunning = request.IsRunning

        End Using

        ' The reply is built after the logging scope has closed; it carries no data.
        Return Task.FromResult(New GVoidResult)

    End Function

    ''' <summary>
    ''' Raises the client's server-terminating event synchronously, then acknowledges with an empty
    ''' result.
    ''' </summary>
    Public Overrides Function ServerTerminating(request As NoArgs, context As Grpc.Core.ServerCallContext) As Task(Of GVoidResult)

        _Engine.RemoteMediaEngineClient.TriggerServerTerminatingEvent()

        Return Task.FromResult(New GVoidResult)

    End Function

    ''' <summary>
    ''' Deserializes the server's settings and raises the client's settings-changed event with them.
    ''' Deserialization or handler errors come back in the result fields.
    ''' </summary>
    Public Overrides Function SettingsChanged(request As SettingsChangedRequest, context As Grpc.Core.ServerCallContext) As Task(Of GVoidResult)

        Try
            _Engine.RemoteMediaEngineClient.TriggerSettingsChangedEvent(JsonConvert.DeserializeObject(Of MediaEngineSettings)(request.SettingsJson))
            Return Task.FromResult(New GVoidResult)
        Catch ex As Exception
            Return Task.FromResult(New GVoidResult With {.ExceptionMessage = ex.ToString, .ExceptionTypeName = ex?.GetType?.Name})
        End Try

    End Function

    ''' <summary>
    ''' Signals that new play logs exist. `NumberPlayLogs` is only logged; the client fetches the
    ''' logs itself.
    ''' </summary>
    Public Overrides Async Function NewPlayLogsAvailable(request As NewPlayLogsRequest, context As Grpc.Core.ServerCallContext) As Task(Of GVoidResult)

        Using _BRDebug.EnterMethod($"{request.NumberPlayLogs}")
            ' Yielding first lets the rest run after the gRPC call has already returned control to
            ' its caller.
            Await Task.Yield
            'because we're in an async function already.
            _Engine?.RemoteMediaEngineClient.RetrievePlayLogsAsync()

        End Using

        ' `RetrievePlayLogsAsync` above is not awaited, so this reply is sent without waiting for
        ' the logs to be fetched, and errors from that fetch do not reach the reply.
        Return New GVoidResult

    End Function

#End Region

End Class

' Handles quick-play requests for the application, along with a few delayed or session-end
' helpers. QuickPlayMediaItemAsync sends command items to the command processor and returns -1 on
' user cancel and 0 otherwise. For other media it fills in any missing engine, database and
' station id from application state, then passes the request to PlayoutCoreShared and returns the
' player's reference. The remaining methods wait before showing update or login UI, or close the
' directory database when the session ends.
Option Explicit On
Option Strict On

Imports GaldeLio.Common6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Configuration
Imports GaldeLio.MyriadCore6.Media
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings
Imports GaldeLio.MyriadCoreGrpc6.Stream
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Exceptions
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Hubs
Imports GaldeLio.MyriadPlayoutCore6.Logging
Imports GaldeLio.MyriadPlayoutCore6.mQuest
Imports GaldeLio.MyriadPlayoutCore6.Player
Imports GaldeLio.MyriadPlayoutCore6.UI.LibraryView.AsRun
Imports GaldeLio.MyriadPlayoutCore6.Voices
Imports Microsoft.AspNet.SignalR.Client
Imports NetSparkleUpdater
Imports NetSparkleUpdater.UI.WPF
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' returns player reference
    ''' </summary>
    Public Async Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer) Implements IAppCallback.QuickPlayMediaItemAsync
        If DebugEnabled Then EnterMethod()
        ' A return of 0 covers several cases: a missing item, a missing processor, any non-cancel
        ' command result and a null player. Callers therefore cannot tell these cases apart by the
        ' value.
        If params.Item Is Nothing Then
            If DebugEnabled Then ExitMethod("no params.item")
            Return 0
        End If
        If params.Item.ContentType = MediaContentTypesEnum.Command Then
            If _CommandProcessor Is Nothing Then
                If DebugEnabled Then ExitMethod("no command processor")
                Return 0
            End If
            Dim actionCmdResultTask = _CommandProcessor.PerformMediaItemCommandAsync(params.Item, ProcessorBase.CommandSourceEnum.Ui, params.Item.MediaId)
            Await actionCmdResultTask
            If Not silentMode Then
                ' Success, ReadOnly and UserCancel are treated as normal outcomes. Any other
                ' result shows an information box with the result text, unless silentMode
                ' suppresses it.
                If actionCmdResultTask.Result.Result <> PerformResult.ResultEnum.Success AndAlso actionCmdResultTask.Result.Result <> PerformResult.ResultEnum.ReadOnly AndAlso actionCmdResultTask.Result.Result <> PerformResult.ResultEnum.UserCancel Then
                    MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.CommandInfoResources.CommandDidNotRunCorrectlyResponseFromCommandProcessorWasText, vbLf, actionCmdResultTask.Result.ToString), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If
            If DebugEnabled Then ExitMethod("Command result:" & actionCmdResultTask.Result.ToString)

            ' -1 is the only signal that lets a caller tell a user cancel apart from every other
            ' command outcome.
            If actionCmdResultTask.Result.Result = PerformResult.ResultEnum.UserCancel Then
                Return -1
            Else
                Return 0
            End If
        Else
            ' Only fields the caller left unset are filled in, so values supplied in params always
            ' take precedence.
            With params
                If .MediaEngine Is Nothing Then
                    .MediaEngine = _MediaEngine
                End If
                If .MyriadDatabase Is Nothing Then
                    .MyriadDatabase = DirectCast(MyriadDatabase, MyriadDatabase)
                End If
                If Not .StationId.HasValue Then
                    If sender IsNot Nothing AndAlso TypeOf sender Is IViewTileStation Then
                        ' Max clamps a negative tile station id to 0. For example, a tile
                        ' reporting -1 yields station 0.
                        .StationId = Max(DirectCast(sender, IViewTileStation).StationId, 0)
                    Else
                        ' This fallback is used when there is no sender or the sender is not a
                        ' station tile. The first active station id is clamped the same way.
                        .StationId = Max(GetFirstActiveStationId(), 0)
                    End If
                End If

            End With
            Dim playerTask = PlayoutCoreShared.QuickPlayMediaItemAsync(params, silentMode)
            Dim player = Await playerTask
            If player Is Nothing Then
                If DebugEnabled Then ExitMethod("no player")
                Return 0
            End If
            If DebugEnabled Then ExitMethod("Player:" & player.Reference)
            Return player.Reference
        End If
    End Function


    Private Async Function CloseWithoutShutdown() As Task
        ' After 10,000 ms the update-needed UI is shown only if _IsShutdown is still false,
        ' meaning shutdown has not completed in that time.
        Await Task.Delay(10000)
        If Not _IsShutdown Then
            SparkleHandler.ShowUpdateNeededUI(False)
        End If
    End Function

    Private Async Function AsyncCleanUp() As Task
        Await Task.Delay(100)
        ' The login prompt is raised with the PostLogout reason, after a 100 ms delay.
        Await PromptForLoginAsync(LoginReasonEnum.PostLogout, Nothing, False)
    End Function

    Private Async Sub Application_SessionEnding()
        ' Any failure while closing is swallowed so that session ending carries on. Because this
        ' is an Async Sub, callers cannot await its completion.
        Try
            Await DirectoryDatabase.CloseDatabaseAsync(CmdLineSilent)
        Catch ex As Exception
            ' fine 
        End Try

    End Sub


End Class

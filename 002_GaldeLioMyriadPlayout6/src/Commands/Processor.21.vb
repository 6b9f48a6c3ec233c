' These nested private classes carry the small pieces of state and the one-argument functions that
' the Processor's command handlers pass around as delegates and event handlers. Lambdas holds
' stateless selectors and projections over layouts, players and recorders. Each *CommandState
' class is filled with a station id, command type and parameters, then finds the first matching
' open window or view tile and returns a PerformResult or sets Handled. Its fields must be
' assigned before its method is called. PlayerCueWaitState releases a SemaphoreSlim on player
' events, and the running-command classes update the owning Processor's lists.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.Layouts
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.UI

Namespace Commands

Partial Public Class Processor
    Inherits ProcessorBase

#Region "command handlers"

    ''' <summary>
    ''' Stateless helpers, each shaped as a single-argument function, so an instance method can be
    ''' handed to LINQ queries or Select calls over layouts, players and recorders.
    ''' </summary>
    Private Class Lambdas

        ''' <summary>
        ''' Yields only the bare file name, so a layout stored as "Morning.xml" is named "Morning".
        ''' </summary>
        Friend Function GetLayoutName(l As LayoutInfo) As String

            Return Path.GetFileNameWithoutExtension(l.Filename)

        End Function

        Friend Function IsPlayerPlaying(p As MediaPlayerBase) As Boolean

            ' A player counts as playing while Playing or PlayingStopping. One whose MediaId is
            ' -99 is excluded whatever its status.
            Return (p.State.Status = MediaPlayerState.StatusEnum.Playing OrElse p.State.Status = MediaPlayerState.StatusEnum.PlayingStopping) AndAlso Not p.MediaId = -99

        End Function

        Friend Function GetRemainingTimeToExtro(p As MediaPlayerBase) As TimeSpan

            Return p.State.RemainingTimeToExtro

        End Function

        Friend Function SelectPlayer(p As MediaPlayerBase) As MediaPlayerBase

            Return p

        End Function

        Friend Function ToRecorderAudio(r As MediaDeviceBase) As MediaRecorderAudio

            ' Direct cast: any device that is not a MediaRecorderAudio throws
            ' InvalidCastException, so only audio recorders may be passed in.
            Return CType(r, MediaRecorderAudio)

        End Function

        Friend Function ToRecorderStatusResult(r As MediaRecorderAudio) As RecorderStatusResult

            ' RecorderIndex comes from the base device Reference. StationId is always 0 here, and
            ' ItemTitle falls back to an empty string when no item is loaded, so the result never
            ' carries Nothing as a title.
            Dim res As New RecorderStatusResult() With {
                .RecorderIndex = CType(r, MediaDeviceBase).Reference,
                .StationId = 0,
                .Status = r.Status,
                .MediaId = r.MediaId,
                .ItemTitle = If(r.MediaItem Is Nothing, "", r.MediaItem.ItemTitle)
            }

            Return res

        End Function

    End Class

    ''' <summary>
    ''' Pairs the log view a command targets with the requested command type.
    ''' SegueEditorCommandState reads it.
    ''' </summary>
    Private Class LogViewCommandState

        Friend TargetLogView As LogView
        Friend CommandType As LogViewCommandTypeEnum

    End Class

    Private Class SegueEditorCommandState

        Friend LogViewCommand As LogViewCommandState
        Friend Handled As Boolean

        Friend Sub ApplyCommand()

            Dim windows = My.Application.Windows.Cast(Of Object)()
            ' Matches a segue editor by the station id of the target log view. If several are open
            ' for that station, the first in application window order wins. LogViewCommand and its
            ' TargetLogView must be set beforehand.
            Dim editorWin = CType(windows.Where(Function(w) TypeOf (w) Is SegueEditorWindow AndAlso CType(w, SegueEditorWindow).SegEditView.StationId = LogViewCommand.TargetLogView.StationId).FirstOrDefault(), SegueEditorWindow)
            Dim effectiveCommandType = LogViewCommand.CommandType
            ' Toggle is resolved here into a concrete command: show when no editor is open for the
            ' station, hide when one is.
            If LogViewCommand.CommandType = LogViewCommandTypeEnum.ToggleSegueEditor Then effectiveCommandType = If(editorWin Is Nothing, LogViewCommandTypeEnum.ShowSegueEditor, LogViewCommandTypeEnum.HideSegueEditor)
            _MyDebugC.WriteLine($"effective Seg Edit command: {effectiveCommandType}")
            Select Case effectiveCommandType
                Case LogViewCommandTypeEnum.ShowSegueEditor
                    If editorWin Is Nothing Then
                        ' No editor exists yet, so the log view's own segue edit command runs on
                        ' the currently highlighted item and opens one.
                        LogViewCommand.TargetLogView.SegEditCommand.Execute(LogViewCommand.TargetLogView.VisibleLogViewItems.HighlitItem)
                    Else
                        Try
                            If Not editorWin.IsVisible Then editorWin.Show()
                            If editorWin.WindowState = WindowState.Minimized Then editorWin.WindowState = WindowState.Normal
                            editorWin.Activate()
                            ' Setting Topmost to True and straight back to False raises the window
                            ' above others without leaving it pinned on top.
                            editorWin.Topmost = True
                            editorWin.Topmost = False
                            editorWin.Focus()
                        Catch ex As Exception
                            'just ignore, in case window is no longer available
                        End Try
                    End If
                    ' Handled is set even when bringing the window forward threw. Command types
                    ' other than show and hide leave Handled unchanged.
                    Handled = True
                Case LogViewCommandTypeEnum.HideSegueEditor
                    If editorWin IsNot Nothing Then
                        Try
                            editorWin.Close()
                        Catch ex As Exception
                            'just ignore, in case window is no longer available
                        End Try
                    End If
                    Handled = True
            End Select

        End Sub

    End Class

    Private Class MediaItemInfoViewCommandState

        Friend StationId As Integer
        Friend CommandType As MediaItemInfoViewCommandTypeEnum
        Friend Verb As String

        ''' <summary>
        ''' Returns Accepted as soon as the play command is executed, without checking what the
        ''' player then did.
        ''' </summary>
        Friend Function PerformCommand() As PerformResult

            Dim infoView = CType(My.Application.GetFirstViewTileOfType(Of MediaItemInfoView)(StationId), MediaItemInfoView)
            ' An open MediaItemInformationWindow for the same station takes priority over the
            ' first info view tile. NotAvailable is returned only when neither exists.
            Dim miiw = CType(My.Application.Windows.Cast(Of Object)().Where(Function(w) TypeOf (w) Is MediaItemInformationWindow AndAlso CType(w, MediaItemInformationWindow).InfoViewControl.StationId = StationId).FirstOrDefault(), MediaItemInformationWindow)
            If miiw IsNot Nothing Then infoView = miiw.InfoViewControl
            If infoView Is Nothing Then
                _MyDebugC.ExitMethod("failed, no Media Item Info View available")
                Return New PerformResult(PerformResult.ResultEnum.NotAvailable, MyriadPlayoutCore6.My.Resources.CommandResources.MediaItemInfoViewNoViewAvailableText)
            Else
                With infoView
                    Select Case CommandType
                        Case MediaItemInfoViewCommandTypeEnum.PlayPause
                            .PlayPauseCommand.Execute()
                            Return New PerformResult(PerformResult.ResultEnum.Accepted)
                        Case MediaItemInfoViewCommandTypeEnum.PlayStop
                            .PlayStopCommand.Execute()
                            Return New PerformResult(PerformResult.ResultEnum.Accepted)
                        Case Else
                            Return New PerformResult(PerformResult.ResultEnum.NotAvailable, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, Verb))
                    End Select
                End With
            End If

        End Function

    End Class

    Private Class PadViewCommandState

        Friend StationId As Integer
        Friend CommandType As PadViewCommandTypeEnum
        Friend Parameters As String()
        Friend Verb As String

        ''' <summary>
        ''' Every branch except Clear needs at least two parameters and reads only Parameters(1). A
        ''' missing pad view for the station short-circuits before the command type is examined.
        ''' </summary>
        Friend Async Function PerformCommandAsync() As Task(Of PerformResult)

            Dim view = CType(My.Application.GetFirstViewTileOfType(Of PadView)(StationId), PadView)
            If view Is Nothing Then
                _MyDebugC.ExitMethod("failed, no Pad View available")
                Return New PerformResult(PerformResult.ResultEnum.NotAvailable, MyriadPlayoutCore6.My.Resources.CommandResources.NoPadViewAvailableText)
            End If
            Dim padView = view
            Select Case CommandType
                Case PadViewCommandTypeEnum.Clear
                    Dim res = padView.ClearPad()
                    ' A False result from ClearPad maps to None rather than an error result.
                    Return New PerformResult(If(res, PerformResult.ResultEnum.Accepted, PerformResult.ResultEnum.None))
                Case PadViewCommandTypeEnum.SetHookMode
                    If Parameters.Count < 2 Then
                        _MyDebugC.ExitMethod("failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.ParametersMissing, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidHookmodeText)
                    End If
                    Dim hookMode As Boolean
                    ' Boolean.TryParse accepts "true"/"False" in any case but not "1" or "0", so
                    ' "1" yields InvalidParameter.
                    If Not Boolean.TryParse(Parameters(1), hookMode) Then
                        _MyDebugC.ExitMethod("failed, invalid hookMode")
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, MyriadPlayoutCore6.My.Resources.CommandResources.InvalidHookmodeText)
                    End If

                    padView.MediaListViewModel.MediaList.HookMode = hookMode
                    Return New PerformResult(PerformResult.ResultEnum.Accepted)
                Case PadViewCommandTypeEnum.SetLoopMode
                    If Parameters.Count < 2 Then
                        _MyDebugC.ExitMethod("failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.ParametersMissing, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidLoopmodeText)
                    End If
                    Dim loopMode As Boolean
                    If Not Boolean.TryParse(Parameters(1), loopMode) Then
                        _MyDebugC.ExitMethod("failed, invalid loopMode")
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, MyriadPlayoutCore6.My.Resources.CommandResources.InvalidLoopmodeText)
                    End If

                    padView.MediaListPlayer.IsLoopMode = loopMode
                    Return New PerformResult(PerformResult.ResultEnum.Accepted)
                Case PadViewCommandTypeEnum.AddMedia
                    If Parameters.Count < 2 Then
                        _MyDebugC.ExitMethod("failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.ParametersMissing, MyriadDatabaseCore6.My.Resources.FavouritesResources.CmdParametersRequiredStationidMediaidText)
                    End If
                    ' Val reads the leading number and ignores trailing text, so "123abc" gives
                    ' 123 and "abc" gives 0. CInt then rounds any fraction.
                    Dim mediaId = CInt(Val(Parameters(1)))
                    Dim resItem = Await padView.MyriadDatabase.MediaBasic.ReadItemAsync(mediaId)
                    Dim mediaItem = resItem?.Result
                    ' Covers both a null read result and a result whose item is Nothing. Either
                    ' way the media id is reported as invalid.
                    If mediaItem Is Nothing Then
                        _MyDebugC.ExitMethod("failed, invalid mediaId")
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
                    End If

                    padView.MediaListViewModel.MediaList.AddItem(mediaItem)
                    Return New PerformResult(PerformResult.ResultEnum.Accepted)

                Case PadViewCommandTypeEnum.Send
                    If Parameters.Count < 2 Then
                        _MyDebugC.ExitMethod("failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.ParametersMissing, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerParametersRequiredStationidPlayerindexText)
                    End If
                    ' Val returns a Double and the index is 1-based. With two players, "1.6"
                    ' passes the range check and CInt rounds it to player 2, while "2.7" is
                    ' rejected.
                    Dim playerIndex = Val(Parameters(1))
                    If playerIndex < 1 OrElse playerIndex > padView.MediaListPlayer.MediaPlayers.NumberPlayers Then
                        _MyDebugC.ExitMethod("failed, invalid playerIndex:" & playerIndex.ToString())
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.PlayerInvalidPlayerIndexColonText, playerIndex.ToString))
                    End If
                    ' ConfigureAwait(False) lets the continuation leave the UI thread. Only a
                    ' result object is built afterwards.
                    Dim res = Await padView.SendToPlayerAsync(CInt(playerIndex)).ConfigureAwait(False)
                    Return New PerformResult(If(res, PerformResult.ResultEnum.Accepted, PerformResult.ResultEnum.None))
                Case Else
                    Return New PerformResult(PerformResult.ResultEnum.NotAvailable, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, Verb))
            End Select

        End Function

    End Class

    Private Class PlayerStatusState

        Friend StationId As Integer

        ''' <summary>
        ''' Copy constructor: passing Nothing leaves StationId at 0.
        ''' </summary>
        Sub New(other As PlayerStatusState)
            If other IsNot Nothing Then
                StationId = other.StationId
            End If
        End Sub

        Friend Function ToPlayerStatusResult(p As MediaPlayerBase) As PlayerStatusResult

            ' Unlike the recorder result, the station id stamped here is the one this state was
            ' given.
            Dim res As New PlayerStatusResult() With {
                .PlayerIndex = CType(p, MediaDeviceBase).Reference,
                .StationId = StationId,
                .Status = p.State.Status,
                .MediaId = p.MediaId,
                .ItemTitle = If(p.State.MediaItem Is Nothing, "", p.State.MediaItem.ItemTitle)
            }

            Return res

        End Function

    End Class

    ''' <summary>
    ''' Lets a caller wait on Semaphore until the watched player reaches the state the command
    ''' needs. Semaphore, CommandType and Player must be set before OnPlayerEvent is attached.
    ''' </summary>
    Private Class PlayerCueWaitState

        Friend Semaphore As SemaphoreSlim
        Friend CommandType As PlayersCommandTypeEnum
        Friend Player As MediaPlayerBase

        Friend Sub OnPlayerEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)

            ' Cued releases the waiter for any command type. TransitionToFading releases it only
            ' for NextTrigger or NextFade, and only once the player is at or past its Extro
            ' section. Each qualifying event releases once.
            Select Case e.Action
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Cued
                    Semaphore.Release()
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.TransitionToFading
                    If CommandType = PlayersCommandTypeEnum.NextTrigger OrElse CommandType = PlayersCommandTypeEnum.NextFade Then
                        If Player.State.CurrentSection >= MediaItemSubSectionEnum.Extro Then
                            Semaphore.Release()
                        End If
                    End If
            End Select

        End Sub

    End Class

    Private Class ExecutionerState

        Friend TargetExecutioner As Executioner
        Friend Owner As Processor

        Friend Function IsForExecutioner(r As RunningCommandInfo) As Boolean

            ' Reference comparison: a running command belongs to this executioner only if it holds
            ' the very same instance.
            Return r.Executioner Is TargetExecutioner

        End Function

    End Class

    Private Class RunningCommandRemovalState

        Friend CommandInfo As RunningCommandInfo
        Friend Outer As ExecutionerState

        Friend Sub RemoveRunningCommand()

            ' Removes the entry from both the full and the visible list of the owning Processor.
            ' HasVisibleRunningCommands is announced only when the visible list actually held the
            ' entry.
            Outer.Owner._RunningCommands.Remove(CommandInfo)
            If Outer.Owner.VisibleRunningCommands.Remove(CommandInfo) Then
                Outer.Owner.NotifyPropertyChanged(NameOf(HasVisibleRunningCommands))
            End If

        End Sub

    End Class

    Private Class LayoutSelectionState

        Friend LayoutName As String
        Friend Layout As LayoutInfo

        Friend Function IsMatchingLayout(l As LayoutInfo) As Boolean

            ' Invariant-culture, case-insensitive match on the name without extension, so
            ' "morning" matches "Morning.xml".
            Return Path.GetFileNameWithoutExtension(l.Filename).Equals(LayoutName, StringComparison.InvariantCultureIgnoreCase)

        End Function

        Friend Sub SelectLayout()

            ' Layout must already be assigned, typically from a layout matched by
            ' IsMatchingLayout.
            My.Application.LayoutManager.SelectLayout(Layout)

        End Sub

    End Class

    Partial Private Class CommandState

        ''' <summary>
        ''' Raw command name, its unparsed parameter string, the source it came from and the station
        ''' it targets, held together with the Processor that owns the command.
        ''' </summary>
        Friend CommandName As String
        Friend CommandParameters As String
        Friend Source As CommandSourceEnum
        Friend StationId As Integer
        Friend Owner As Processor

    End Class

#End Region

End Class

End Namespace

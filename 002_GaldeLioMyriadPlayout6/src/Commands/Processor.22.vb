' These members of the partial command processor run media-item commands and return their results,
' keep the lists of running commands, open and close stations through the Application object, show
' message boxes, and route segue editor view commands. A media-item command starts through an
' executioner, and an executioner of Nothing returns a Rejected result. Otherwise the caller
' either spins on the executioner's Status until it reads Complete or awaits
' WaitUntilCompletedAsync. Segue editor commands first look for an open SegueEditorWindow for the
' station and fall back to the first SegueEditorView tile.
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngineEventArgsClasses
Imports GaldeLio.MyriadCore6.MetadataCache
Imports GaldeLio.Common6.PresentationControls
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore6
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Collections.Concurrent
Imports GaldeLio.MyriadPlayoutCore6.UI

Namespace Commands

    Partial Public Class Processor
        Inherits MyriadPlayoutCore6.Commands.ProcessorBase

        ''' <summary>
        ''' Integer codes for legacy input commands, where Unknown is 0, the default value of an
        ''' unset Integer.
        ''' </summary>
        Private Enum LegacyICCommandEnum As Integer
            Unknown = 0
            Play = 1
            Cue = 2
        End Enum

        ''' <summary>
        ''' Integer codes for legacy log item actions, where 0 again means Unknown.
        ''' </summary>
        Private Enum LegacyLogItemCommandEnum As Integer
            Unknown = 0
            Preview = 1
            Delete = 2
            ToggleDelete = 3
            ToggleEnding = 4
        End Enum

        ''' <summary>
        ''' Integer codes for legacy log view navigation, numbered from Unknown at 0 up to
        ''' ScrollDown at 7.
        ''' </summary>
        Private Enum LegacyLogViewCommandEnum As Integer
            Unknown = 0
            Home = 1
            NextHour = 2
            PrevHour = 3
            PageUp = 4
            PageDown = 5
            ScrollUp = 6
            ScrollDown = 7
        End Enum

#Region "Running Commands"
        ''' <summary>
        ''' Starts the command through PerformCommand using the verb and the id string, then blocks
        ''' the calling thread until the executioner finishes and returns its Result.
        ''' </summary>
        Private Overloads Function PerformMediaItemCommand(ByVal verb As String, ByVal primaryUniqueIdString As String, ByVal source As MyriadPlayoutCore6.Commands.ProcessorBase.CommandSourceEnum, ByVal iSourceReference As Integer) As MyriadPlayoutCore6.Commands.PerformResult
            Dim oExecutioner As MyriadPlayoutCore6.Commands.ExecutionerBase = PerformCommand(verb, primaryUniqueIdString, source, iSourceReference)
            If oExecutioner Is Nothing Then
                ___BRDebug.Append("Failed to PerformMediaItemCommand", DebugMode.Normal, DebugIndent.None)
                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Rejected)
            End If
            ' The empty loop keeps re-reading Status and exits only once it equals Complete, so
            ' this method returns only after the executioner reports completion.
            Do
            Loop While oExecutioner.Status <> MyriadPlayoutCore6.Commands.ExecutionerBase.StatusEnum.Complete
            Return oExecutioner.Result
        End Function

        ''' <summary>Performs the MediaItem Command and waits then returns the Execution Result.</summary>
        ''' <param name="iMediaItem">The MediaItem to Act on.</param>
        ''' <param name="source">The way the code source triggered this command.</param>
        ''' <returns>Success status</returns>
        Private Async Function PerformMediaItemCommandAndWaitAsync(ByVal iMediaItem As MediaItem, ByVal source As MyriadPlayoutCore6.Commands.ProcessorBase.CommandSourceEnum, ByVal iSourceReference As Integer) As Task(Of MyriadPlayoutCore6.Commands.PerformResult)
            ' Uses the overload that takes a MediaItem and awaits completion without blocking the
            ' thread, unlike the verb-and-id version above.
            Dim oExecutioner As MyriadPlayoutCore6.Commands.ExecutionerBase = PerformMediaItemCommand(iMediaItem, source, iSourceReference)
            If oExecutioner Is Nothing Then
                ___BRDebug.Append("Failed to PerformMediaItemCommand", DebugMode.Normal, DebugIndent.None)
                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Rejected)
            End If
            Await oExecutioner.WaitUntilCompletedAsync()
            Return oExecutioner.Result
        End Function

        ''' <summary>
        ''' Every running command goes into _RunningCommands, and only visible ones also go into
        ''' VisibleRunningCommands.
        ''' </summary>
        Private Sub AddRunningCommandToCollections(ByVal cRunningCommand As RunningCommandInfo, ByVal bIsVisible As Boolean)
            _RunningCommands.Add(cRunningCommand)
            If bIsVisible Then
                VisibleRunningCommands.Add(cRunningCommand)
                ' Raises a change notification so that anything bound to HasVisibleRunningCommands
                ' re-reads it after the visible list grows.
                NotifyPropertyChanged("HasVisibleRunningCommands")
            End If
        End Sub

        Private Function PerformRunningCommandAsync(ByVal cRunningCommand As RunningCommandInfo) As Task(Of MyriadPlayoutCore6.Commands.PerformResult)
            ' Forwards the stored text, caption, source and source reference to the command's own
            ' executioner, passing True as the last argument.
            Return cRunningCommand.Executioner.PerformCommandInternalAsync(cRunningCommand.CommandText, cRunningCommand.CommandCaption, cRunningCommand.Source, cRunningCommand.SourceReference, True)
        End Function

#End Region

#Region "Open & Close Stations"
        Private Async Function OpenStationCommandAsync(ByVal cAppCommands As Application, ByVal cStationInfo As StationInfo) As Task(Of Boolean)
            ' Opens the station using the application's shared media engine.
            Return Await cAppCommands.OpenStationAsync(cStationInfo, My.Application.MediaEngine, True)
        End Function

        Private Async Function CloseStationCommandAsync(ByVal cAppCommands As Application, ByVal cActiveStation As ActiveStationInfo) As Task(Of Boolean)
            ' Closes the station with the Command reason and passes False as the last argument.
            Return Await cAppCommands.CloseStationAsync(cActiveStation, Application.CloseStationReasonEnum.Command, False)
        End Function

        Private Async Function CloseStationByIndexCommandAsync(ByVal cAppCommands As Application, ByVal iStationIndex As Integer) As Task(Of Boolean)
            ' The index is passed straight to ActiveStations, so it must refer to an existing
            ' entry there.
            Return Await cAppCommands.CloseStationAsync(cAppCommands.ActiveStations(iStationIndex), Application.CloseStationReasonEnum.Command, False)
        End Function

#End Region

#Region "Encoders"
        Private Function IsEncoderConnectionNumber(ByVal cConnection As BREncoder1ServiceConnection, ByVal iConnectionNumber As Integer) As Boolean
            Return cConnection.Settings.ConnectionNumber = iConnectionNumber
        End Function
#End Region

#Region "Messages"
        Private Sub ShowInformationMessage(ByVal sMessage As String)
            ' If(sMessage, "") turns a Nothing message into empty text before it is shown, and the
            ' application title is used as the caption.
            MessageBox.Show(String.Format("{0}", If(sMessage, "")), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End Sub

        Private Function AskYesNoQuestion(ByVal sMessage As String) As MessageBoxResult
            Dim eResult As MessageBoxResult
            ' The dialog offers only Yes and No, and the button the user picks is returned
            ' unchanged.
            eResult = MessageBox.Show(String.Format("{0}", If(sMessage, "")), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question)
            Return eResult
        End Function
#End Region

#Region "Segue Editor View Commands"

        Private Overloads Function HandleSegEditViewCommand(ByVal iActiveStation As ActiveStationInfo, ByVal cViewCommandType As MyriadPlayoutCore6.Commands.ProcessorBase.SegEditViewCommandTypeEnum, ByVal sSource As String) As MyriadPlayoutCore6.Commands.PerformResult
            ' Finds the first open window whose editor belongs to the same station id as
            ' iActiveStation. Cast(Of Object) lets the filter test the type before casting each
            ' window.
            Dim cSEW As SegueEditorWindow = CType(My.Application.Windows.Cast(Of Object).Where(Function(w)
                                                                                                   Return TypeOf w Is SegueEditorWindow AndAlso CType(w, SegueEditorWindow).SegEditView.StationId = iActiveStation.StationInfo.StationId
                                                                                               End Function).FirstOrDefault, SegueEditorWindow)
            ' ShowToggle is resolved here. With no window open for the station it becomes Show;
            ' with one open it becomes Hide.
            If cViewCommandType = MyriadPlayoutCore6.Commands.ProcessorBase.SegEditViewCommandTypeEnum.ShowToggle Then
                If cSEW Is Nothing Then
                    cViewCommandType = MyriadPlayoutCore6.Commands.ProcessorBase.SegEditViewCommandTypeEnum.Show
                Else
                    cViewCommandType = MyriadPlayoutCore6.Commands.ProcessorBase.SegEditViewCommandTypeEnum.Hide
                End If
            End If
            Select Case cViewCommandType
                Case MyriadPlayoutCore6.Commands.ProcessorBase.SegEditViewCommandTypeEnum.Show
                    Try
                        Dim oLV As LogView = CType(My.Application.GetFirstViewTileOfType(Of LogView), LogView)
                        ' Show acts only when no window is open for this station and a LogView
                        ' tile exists. It then runs the log view's segue edit command on the
                        ' highlighted item.
                        If cSEW Is Nothing AndAlso oLV IsNot Nothing Then
                            oLV.SegEditCommand.Execute(oLV.VisibleLogViewItems.HighlitItem)
                        End If
                    Catch ex As Exception

                    End Try
                    ' Complete is returned even when nothing was opened or the attempt threw.
                    Dim cResult As New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Complete)
                    Return cResult
                Case MyriadPlayoutCore6.Commands.ProcessorBase.SegEditViewCommandTypeEnum.Hide
                    Try
                        ' Hide closes the station's window if there is one and still reports
                        ' Complete when there is none.
                        If cSEW IsNot Nothing Then
                            cSEW.Close()
                        End If
                    Catch ex As Exception

                    End Try
                    Dim cResult As New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Complete)
                    Return cResult
                Case Else
                    ' Other command types need an editor view. The first SegueEditorView tile is
                    ' the default.
                    Dim cSEV As SegueEditorView = CType(My.Application.GetFirstViewTileOfType(Of SegueEditorView), SegueEditorView)

                    ' If a window for this station is open, its view is used in place of the tile.
                    If cSEW IsNot Nothing Then cSEV = cSEW.SegEditView

                    ' With neither a window nor a tile available, the command is rejected as
                    ' non-existent and carries the no-editor message.
                    If cSEV Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.Failed, "failed, no Segue Editor available", "HandleSegEditViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\SegEditViewCommands.vb", 109)
                        Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.RejectedNonExistent, MyriadPlayoutCore6.My.Resources.CommandResources.SegueEditorNoneAvailableText)
                    End If
                    With cSEV
                        ' Only PreviewToggle and FetchNewVoiceLink are handled, each by running
                        ' the matching editor command and reporting Complete.
                        Select Case cViewCommandType
                            Case MyriadPlayoutCore6.Commands.ProcessorBase.SegEditViewCommandTypeEnum.PreviewToggle
                                .SegueEditor.PrimaryActionCommand.Execute()
                                Dim cResult As New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Complete)
                                Return cResult
                            Case MyriadPlayoutCore6.Commands.ProcessorBase.SegEditViewCommandTypeEnum.FetchNewVoiceLink
                                .SegueEditor.StartNewVoiceLinkCommand.Execute()
                                Dim cResult As New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Complete)
                                Return cResult
                        End Select
                        ' Any other type, for example a value not matched above, falls through to
                        ' this rejection, whose message is formatted with sSource.
                        Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.RejectedNonExistent, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, sSource))
                    End With
            End Select
        End Function
#End Region

    End Class

End Namespace

Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Commands
    ''' <summary>
    ''' The command processor's frame: where commands come from, the verbs of each area, running a
    ''' command text to its result, and the handler of each area. A handler that the program does
    ''' not override answers that the command is not known.
    ''' </summary>
    Partial Public MustInherit Class ProcessorBase
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Raised only through NotifyPropertyChanged. Nothing in this class calls that, so the
        ''' event fires only when a derived processor reports a property.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>Where a command came from; Node is the serial port.</summary>
        Public Enum CommandSourceEnum
            ''' <summary>
            ''' User is 0, so a source left at its default reads as User.
            ''' </summary>
            User
            Tcp
            Udp
            Node
            RestApi
            Log
            Ui
            Keyboard
            InlineCommand
            Parser
        End Enum

        ''' <summary>
        ''' Verbs of the Ai area. In every verb enum here, None is 0 and the other members are
        ''' numbered in declaration order. So Enum.GetNames, which orders by value, lists them as
        ''' written, and GetAvailableCommandsText drops only None.
        ''' </summary>
        Public Enum AiCommandTypeEnum
            None
            GenerateNewScriptUsingGpt
            GenerateTextToSpeechAudio
            GetAvailableVoices
            GetDefaultVoice
            GetNewMediaItemFromScript
            NewMediaItemFromScript
        End Enum

        ''' <summary>
        ''' The base HandleFavouritesCommandAsync answers invalidCommand for each of these verbs
        ''' until a derived processor overrides it.
        ''' </summary>
        Public Enum FavouriteCommandTypeEnum
            None
            Fire
            Cue
        End Enum

        ''' <summary>
        ''' With three verbs besides None, the help text gets Hardware.GetHardwareLine,
        ''' Hardware.SetHardwareLine and Hardware.PulseHardwareLine.
        ''' </summary>
        Public Enum HardwareCommandTypeEnum
            None
            GetHardwareLine
            SetHardwareLine
            PulseHardwareLine
        End Enum

        Public Enum LogCommandTypeEnum
            None
            AutoSchedule
            CopyHour
            DeleteHour
            MergeAdverts
            RemoveAllAdverts
            SetHourChainType
        End Enum

        ''' <summary>
        ''' These names appear in the help text exactly as declared, so renaming a member changes
        ''' the Area.Verb line users see.
        ''' </summary>
        Public Enum LogViewCommandTypeEnum
            None
            ChangeSelectedItemChainType
            Cue
            CueEMP
            CueVideo
            DeleteItem
            HideSegueEditor
            JumpTo
            JumpToNextHalfHour
            JumpToNextHour
            JumpToNow
            JumpToPreviousHour
            Play
            PlayEMP
            PlayVideo
            Preview
            PreviewEMP
            PreviewVideo
            ScrollItemDown
            ScrollItemUp
            ScrollPageDown
            ScrollPageUp
            SelectedItemStopOnContinue
            SelectedItemStopOnCue
            SelectedItemStopOnThirdClick
            ShowSegueEditor
            ToggleChainItem
            ToggleSegueEditor
            ToggleSoftDeleteRestoreItem
        End Enum

        Public Enum MediaCommandTypeEnum
            None
            CopyMediaItem
            CreateMediaItem
            DefineMediaListNextItemToPlay
            DeleteMediaItem
            IsMediaItemAvailableThisWorkstation
            IsMediaItemInUseThisWorkstation
            MoveMediaItem
            ReadMediaItemFirstNote
            WriteMediaItemFirstNote
        End Enum

        Public Enum MediaItemInfoViewCommandTypeEnum
            None
            Auditions
            Comments
            Disco
            MediaEditor
            PlayPause
            PlayStop
            Poll
            Properties
            Web
        End Enum

        ''' <summary>
        ''' GetNames keeps the snake_case names as declared, giving help lines such as
        ''' Mixer.read_console_faderpos.
        ''' </summary>
        Public Enum MixerCommandTypeEnum
            None
            read_console_channelfaderpos
            read_console_channelonstate
            read_console_channelpflstate
            read_console_faderpos
            read_console_onstate
            read_console_pflstate
            read_mic_onstate
            read_myriad_faderpos
            read_myriad_onstate
            read_myriad_pflstate
            write_console_channelfaderpos
            write_console_channelonstate
            write_console_channelpflstate
            write_console_faderpos
            write_console_onstate
            write_console_pflstate
            write_myriad_faderpos
            write_myriad_onstate
            write_myriad_pflstate
        End Enum

        ''' <summary>
        ''' Gives twelve OnAir lines in the help text, from OnAir.DisableInformationUpdates to
        ''' OnAir.SetOnAir.
        ''' </summary>
        Public Enum OnAirCommandTypeEnum
            None
            DisableInformationUpdates
            EnableInformationUpdates
            GetCurrentFirstItemId
            GetCurrentShowDetails
            GetNextPlayingIds
            GetNowPlayingIds
            GetOnAirStatus
            SetCurrentShowDetails
            SetNewNowPlayingString
            SetNowPlaying
            SetOffAir
            SetOnAir
        End Enum

        Public Enum PadViewCommandTypeEnum
            None
            AddMedia
            Clear
            Send
            SetHookMode
            SetLoopMode
        End Enum

        ''' <summary>
        ''' GetEndTypeFromCommandType maps these verbs to the player action that ends a wait. Pause
        ''' and PauseAtItem map to ePaused; PausePlay and QuickPause to Complete; the three Close
        ''' verbs to eClosed; QuickCue and Recue to eCued. Any other member, None included, maps to
        ''' ePlaying.
        ''' </summary>
        Public Enum PlayersCommandTypeEnum
            None
            Close
            CloseAll
            CloseAtItem
            CompleteLoop
            CompletePlayerLoop
            Count
            FadeOut
            FadeOutPlayer
            FadeTo
            FadeToPlayer
            GetNumberAvailable
            GetStatus
            MuteAll
            NextFade
            NextTrigger
            Pause
            PauseAtItem
            PausePlay
            Play
            PlayCommand
            PlayPause
            QuickCue
            QuickPause
            QuickPlay
            Recue
            SetDucked
            SetPreviewMode
            SetVolume
            UnMuteAll
        End Enum

        ''' <summary>
        ''' Stop is bracketed only because it is a Visual Basic keyword. Its name is still Stop, so
        ''' the help lists Qae.Stop.
        ''' </summary>
        Public Enum QaeCommandTypeEnum
            None
            CancelSmartTransfer
            ChangeChain
            ChangeMode
            Dump
            GetMode
            Go
            KeepTime
            KillAll
            RequestSmartTransfer
            Status
            [Stop]
            Toggle
            ToggleChain
        End Enum

        ''' <summary>
        ''' Eleven verbs besides None, so the help text has eleven Recorder lines.
        ''' </summary>
        Public Enum RecorderCommandTypeEnum
            None
            AbandonRecording
            GetNumberAvailableRecorders
            GetNumberRecorders
            GetRecordersStatus
            PauseRecording
            Record
            RecordToFile
            ResumeRecording
            StopRecording
            UpdateRecording
            WaitForLevel
        End Enum

        Public Enum RemoteCommandTypeEnum
            None
            GetContentDownload
            GetHttp
            SendCommand
            SendTcp
            SendUdp
        End Enum

        Public Enum SegEditViewCommandTypeEnum
            None
            Approve
            AskApproval
            Cancel
            FetchNewVoiceLink
            Hide
            HideWindow
            HotKey
            ListTaggedObjects
            PreviewToggle
            SegmentType
            SetVoiceCurrentDuration
            SetVoiceCurrentPosition
            Show
            ShowToggle
            ShowWindow
            StartAction
            StartNewVoiceTrack
            Status
            WindowState
        End Enum

        Public Enum SplitsCommandTypeEnum
            None
            CueSplit
            CueSplitBreakId
            DumpAllSplitBreaks
            DumpAllSplits
            DumpSplit
            DumpSplitBreak
            PlaySplit
            PlaySplitBreak
            PlaySplitBreakId
        End Enum

        ''' <summary>
        ''' Names keep their capitals as declared, so the help line reads Station.StationID.
        ''' </summary>
        Public Enum StationCommandTypeEnum
            None
            Close
            OnAirControllerLocationId
            OnAirControllerLocationName
            Open
            StartEncoder
            StartEncoderGroup
            StationID
            StationName
            StopEncoder
            StopEncoderGroup
        End Enum

        ''' <summary>
        ''' Error is bracketed only as a keyword. GetNames yields Error, so the help lists
        ''' System.Error.
        ''' </summary>
        Public Enum SystemCommandTypeEnum
            None
            FileExists
            GetDate
            GetDateOffset
            GetDay
            GetDayOfWeek
            GetDayOfWeekText
            GetHour
            GetLocation
            GetMachineName
            GetMinute
            GetMonth
            GetMyriadFirstName
            GetMyriadFullName
            GetMyriadLastName
            GetMyriadLoginName
            GetSecond
            GetUTCDate
            GetUTCDateOffset
            GetUTCDay
            GetUTCDayOfWeek
            GetUTCDayOfWeekText
            GetUTCHour
            GetUTCMinute
            GetUTCMonth
            GetUTCSecond
            GetUTCYear
            GetYear
            IsMyriadLive
            IsMyriadLiveOrLocal
            IsUserOrGroup
            Question
            Notification
            [Error]
        End Enum

        ''' <summary>The verbs of each area, in the order GetAvailableCommandsText lists them.</summary>
        Private Shared ReadOnly AreaVerbs As New Dictionary(Of AreaEnum, Type) From {
            {AreaEnum.Ai, GetType(AiCommandTypeEnum)}, {AreaEnum.Remote, GetType(RemoteCommandTypeEnum)},
            {AreaEnum.System, GetType(SystemCommandTypeEnum)}, {AreaEnum.Favourites, GetType(FavouriteCommandTypeEnum)},
            {AreaEnum.Station, GetType(StationCommandTypeEnum)}, {AreaEnum.Media, GetType(MediaCommandTypeEnum)},
            {AreaEnum.Log, GetType(LogCommandTypeEnum)}, {AreaEnum.PadView, GetType(PadViewCommandTypeEnum)},
            {AreaEnum.LogView, GetType(LogViewCommandTypeEnum)}, {AreaEnum.SegEditView, GetType(SegEditViewCommandTypeEnum)},
            {AreaEnum.MediaItemInfoView, GetType(MediaItemInfoViewCommandTypeEnum)}, {AreaEnum.Qae, GetType(QaeCommandTypeEnum)},
            {AreaEnum.Players, GetType(PlayersCommandTypeEnum)}, {AreaEnum.Recorder, GetType(RecorderCommandTypeEnum)},
            {AreaEnum.Hardware, GetType(HardwareCommandTypeEnum)}, {AreaEnum.Mixer, GetType(MixerCommandTypeEnum)},
            {AreaEnum.OnAir, GetType(OnAirCommandTypeEnum)}, {AreaEnum.Splits, GetType(SplitsCommandTypeEnum)}}

        ''' <summary>
        ''' Built with Me as the field initialises, so each processor has its own watcher.
        ''' TrackEvent always goes through it.
        ''' </summary>
        Public ReadOnly MetricsWatcher As New Metrics.ObjectWatcher(Me)

        ''' <summary>The kind the processor's debug lines are written with.</summary>
        Public Property DebugMode As DebugMode = DebugMode.Commands

        ''' <summary>
        ''' RaiseEvent calls the handlers synchronously on the calling thread, with the name the
        ''' derived class passes.
        ''' </summary>
        Protected Sub NotifyPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Passes the properties on unchanged; Nothing means the event carries none.
        ''' </summary>
        Protected Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing)
            MetricsWatcher.TrackEvent(name, properties)
        End Sub

        ''' <summary>
        ''' Forwards to Metrics.GetPropertiesFromPairsArray, so a derived class can build
        ''' TrackEvent's properties without naming Metrics.
        ''' </summary>
        Protected Shared Function GetPropertiesFromPairsArray(ParamArray pairs() As Object) As Dictionary(Of String, String)
            Return Metrics.GetPropertiesFromPairsArray(pairs)
        End Function

#Region "Running commands"

        ''' <summary>Starts the command text and gives the executioner that runs it.</summary>
        Protected MustOverride Function PerformCommand(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase

        ''' <summary>
        ''' Does for a media item what PerformCommand does for text, giving the executioner that
        ''' PerformMediaItemCommandAsync waits on.
        ''' </summary>
        Public MustOverride Function PerformMediaItemCommand(item As MediaItem, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase

        ''' <summary>Runs the command text and gives its result once it has finished.</summary>
        Public Overridable Function PerformCommandAsync(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As Task(Of PerformResult)
            ' The task completes when the executioner's Status first becomes Completed, with the
            ' Result it holds at that moment. It does not await Execute itself, so an executioner
            ' that never reaches Completed leaves this task pending. When the executioner runs
            ' through Execute, an exception in the command comes back as a fail result, not as a
            ' faulted task.
            Return PerformCommand(commandText, commandCaption, source, sourceReference).WaitUntilCompletedAsync()
        End Function

        ''' <summary>
        ''' Uses sourceReference 0 and calls the overridable overload, so a derived override applies
        ''' here too.
        ''' </summary>
        Public Function PerformCommandAsync(commandText As String, commandCaption As String, source As CommandSourceEnum) As Task(Of PerformResult)
            Return PerformCommandAsync(commandText, commandCaption, source, 0)
        End Function

        ''' <summary>
        ''' Completes the same way as PerformCommandAsync, on the executioner's first Completed
        ''' status.
        ''' </summary>
        Public Overridable Function PerformMediaItemCommandAsync(item As MediaItem, source As CommandSourceEnum, sourceReference As Integer) As Task(Of PerformResult)
            Return PerformMediaItemCommand(item, source, sourceReference).WaitUntilCompletedAsync()
        End Function

#End Region

#Region "Help texts"

        ''' <summary>Every command this processor knows, one Area.Verb a line.</summary>
        Public Shared Function GetAvailableCommandsText() As String
            ' Builds one line per verb, area by area from AreaVerbs, then joins them with CRLF and
            ' no trailing newline. For example, the Hardware entry adds three lines. External and
            ' Layouts have no entry in AreaVerbs, so they add no lines even when a derived
            ' processor handles them.
            Dim lines As New List(Of String)
            For Each area In AreaVerbs
                ' Skip(1) drops the first name GetNames returns, which is None, because None holds
                ' the value 0 in each mapped enum.
                For Each verb In [Enum].GetNames(area.Value).Skip(1)
                    lines.Add($"{area.Key}.{verb}")
                Next
            Next
            ' Commands has no verb enum, so its two verbs are added by hand. They match the names
            ' HandleCommandsCommand accepts.
            lines.Add($"{AreaEnum.Commands}.StopOnFail")
            lines.Add($"{AreaEnum.Commands}.IgnoreFails")
            Return String.Join(vbCrLf, lines)
        End Function

        ''' <summary>
        ''' The hardware line states, comma-separated, in the order Enum.GetNames gives.
        ''' </summary>
        Public Shared Function GetValidHWLineStatesString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(HardCoreClient6.HardwareLineStateEnum)))
        End Function

        ''' <summary>
        ''' DateInterval is the Visual Basic enum of date parts, such as Year, Month and Hour; its
        ''' names are joined the same way.
        ''' </summary>
        Public Shared Function GetValidDateIntervalString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(DateInterval)))
        End Function

#End Region

#Region "Handlers"

        ''' <summary>
        ''' Builds invalidCommand with "Area.verb" as the message; a derived processor that doesn't
        ''' handle Mixer.read_mic_onstate, for example, answers "Mixer.read_mic_onstate". A Nothing
        ''' verb gives just "Mixer.".
        ''' </summary>
        Private Shared Function UnknownVerb(area As AreaEnum, verb As String) As PerformResult
            Return New PerformResult(PerformResult.ResultEnum.invalidCommand, $"{area}.{verb}")
        End Function

        ''' <summary>StopOnFail and IgnoreFails are carried out by the executioner; this accepts them.</summary>
        Public Overridable Function HandleCommandsCommand(objectVerb As String, parametersArray() As String) As PerformResult
            ' Lowering the verb makes StopOnFail, stoponfail and STOPONFAIL equal. A Nothing verb
            ' stays Nothing, matches no case and falls through to UnknownVerb.
            Select Case objectVerb?.ToLower
                Case "stoponfail", "ignorefails"
                    Return New PerformResult(PerformResult.ResultEnum.ok)
            End Select
            Return UnknownVerb(AreaEnum.Commands, objectVerb)
        End Function

        ''' <summary>
        ''' Each base handler below ignores parametersArray and answers UnknownVerb for its own
        ''' area. A derived processor overrides only the areas it supports.
        ''' </summary>
        Public Overridable Function HandleAiCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.Ai, objectVerb)
        End Function

        ''' <summary>
        ''' External has no verb enum in AreaVerbs, so its verbs never show in
        ''' GetAvailableCommandsText.
        ''' </summary>
        Public Overridable Function HandleExternalCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.External, objectVerb)
        End Function

        Public Overridable Function HandleRemoteCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.Remote, objectVerb)
        End Function

        Public Overridable Function HandleSystemCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.System, objectVerb)
        End Function

        ''' <summary>
        ''' Layouts has no verb enum in AreaVerbs either, so it is handled here but never listed in
        ''' the help text.
        ''' </summary>
        Public Overridable Function HandleLayoutsCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.Layouts, objectVerb)
        End Function

        Public Overridable Function HandleMediaCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.Media, objectVerb)
        End Function

        Public Overridable Function HandleLogCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.Log, objectVerb)
        End Function

        Public Overridable Function HandleLogViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.LogView, objectVerb)
        End Function

        Public Overridable Function HandleSegEditViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.SegEditView, objectVerb)
        End Function

        Public Overridable Function HandleMediaItemInfoViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.MediaItemInfoView, objectVerb)
        End Function

        Public Overridable Function HandleRecorderCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.Recorder, objectVerb)
        End Function

        Public Overridable Function HandleOnAirCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return UnknownVerb(AreaEnum.OnAir, objectVerb)
        End Function

        ''' <summary>
        ''' The handlers from here on return a Task. The base versions give one that has already
        ''' completed, via Task.FromResult, so awaiting them never blocks.
        ''' </summary>
        Public Overridable Function HandleFavouritesCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(UnknownVerb(AreaEnum.Favourites, objectVerb))
        End Function

        Public Overridable Function HandleStationCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(UnknownVerb(AreaEnum.Station, objectVerb))
        End Function

        Public Overridable Function HandlePadViewCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(UnknownVerb(AreaEnum.PadView, objectVerb))
        End Function

        Public Overridable Function HandleQaeCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(UnknownVerb(AreaEnum.Qae, objectVerb))
        End Function

        Public Overridable Function HandlePlayersCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(UnknownVerb(AreaEnum.Players, objectVerb))
        End Function

        Public Overridable Function HandleHardwareCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(UnknownVerb(AreaEnum.Hardware, objectVerb))
        End Function

        Public Overridable Function HandleMixerCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(UnknownVerb(AreaEnum.Mixer, objectVerb))
        End Function

        Public Overridable Function HandleSplitsCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(UnknownVerb(AreaEnum.Splits, objectVerb))
        End Function

        ''' <summary>
        ''' The base answers invalidCommand with the whole command line as the message. It does not
        ''' use the caption or the reason.
        ''' </summary>
        Public Overridable Function HandleLegacyCommandAsync(commandLine As String, commandCaption As String, reason As String) As Task(Of PerformResult)
            Return Task.FromResult(New PerformResult(PerformResult.ResultEnum.invalidCommand, commandLine))
        End Function

#End Region

    End Class
End Namespace

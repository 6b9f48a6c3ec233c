Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' A recorder's recording: asked for (or armed to wait for the source's level), paused and
    ''' resumed, then saved or abandoned; the engine tells the program through RecorderActionEvent.
    ''' </summary>
    Partial Public Class MediaRecorderAudio
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>Where the recorder is: free to take a recording, recording, or holding one whose source has stopped or paused.</summary>
        Public Enum StatusEnum
            Idle
            Available = Idle
            Recording
            SourceStopped
            SourcePaused
        End Enum

        ''' <summary>Whether audio is being recorded now.</summary>
        Public Enum RecorderStateEnum
            Stopped = StatusEnum.Idle
            Running = StatusEnum.Recording
        End Enum

        ''' <summary>How a recording is asked for.</summary>
        Public Class RequestRecordItemParams
        End Class

        Private ReadOnly _Engine As MediaEngine
        Private ReadOnly _RecordedTime As New Stopwatch

        Public Sub New()
        End Sub

        Public Sub New(engine As MediaEngine, reference As Integer)
            _Engine = engine
            Me.Reference = reference
        End Sub

        Private _Status As StatusEnum = StatusEnum.Idle

        ''' <summary>Where the recorder is; a change is notified, so the debug status window follows it.</summary>
        Public Property Status As StatusEnum
            Get
                Return _Status
            End Get
            Set(value As StatusEnum)
                If _Status = value Then Return
                _Status = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Status)))
            End Set
        End Property
        ''' <summary>The item being recorded; Nothing when none is.</summary>
        Public Property MediaItem As MediaItem

        Public ReadOnly Property MediaId As Integer?
            Get
                Return MediaItem?.MediaId
            End Get
        End Property

        ''' <summary>How long the recording has taken audio.</summary>
        Public ReadOnly Property RecordedTimeActual As TimeSpan
            Get
                Return _RecordedTime.Elapsed
            End Get
        End Property

        Public Overrides Function GetStatus() As MediaDeviceState.StatusEnum
            Return If(MediaItem Is Nothing, MediaDeviceState.StatusEnum.Closed, MediaDeviceState.StatusEnum.Open)
        End Function

        ''' <summary>Starts a new recording (titled Recording until it is saved); False while one is held.</summary>
        Public Function RequestRecordItem(params As RequestRecordItemParams, source As RecorderEventArgs.ActionSourceEnum) As Boolean
            If Status <> StatusEnum.Idle Then Return False
            MediaItem = New MediaItem With {.Title = "Recording"}
            _RecordedTime.Restart()
            Status = StatusEnum.Recording
            Return True
        End Function

        ''' <summary>Arms a new recording that starts when the source's level rises; False while one is held.</summary>
        Public Function WaitForLevel(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            If Status <> StatusEnum.Idle Then Return False
            MediaItem = New MediaItem With {.Title = "Recording"}
            _RecordedTime.Reset()
            Status = StatusEnum.SourceStopped
            Return True
        End Function

        Public Function PauseRecording(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            If Status <> StatusEnum.Recording Then Return False
            _RecordedTime.Stop()
            Status = StatusEnum.SourcePaused
            Return True
        End Function

        Public Function ResumeRecording(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            If Status <> StatusEnum.SourcePaused AndAlso Status <> StatusEnum.SourceStopped Then Return False
            _RecordedTime.Start()
            Status = StatusEnum.Recording
            Return True
        End Function

        ''' <summary>Ends the recording and hands its item on to be saved (RecorderActionEvent Recorded).</summary>
        Public Function CloseAndSaveRecording(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            Return EndRecording(RecorderEventArgs.ActionEnum.Recorded, source)
        End Function

        ''' <summary>Ends the recording and drops it (RecorderActionEvent Deleted).</summary>
        Public Function AbandonRecording(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            Return EndRecording(RecorderEventArgs.ActionEnum.Deleted, source)
        End Function

        Private Function EndRecording(action As RecorderEventArgs.ActionEnum, source As RecorderEventArgs.ActionSourceEnum) As Boolean
            Dim item = MediaItem
            If item Is Nothing Then Return False
            _RecordedTime.Stop()
            item.Duration = _RecordedTime.Elapsed
            MediaItem = Nothing
            Status = StatusEnum.Idle
            _Engine?.OnRecorderAction(Me, New RecorderEventArgs With {.Action = action, .ActionSource = source, .MediaItem = item})
            Return True
        End Function
    End Class

    Partial Public Class MediaEngine
        Friend Sub OnRecorderAction(recorder As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs)
            RaiseEvent RecorderActionEvent(Me, recorder, e)
        End Sub
    End Class
End Namespace

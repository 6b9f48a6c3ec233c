Namespace GaldeLio.MyriadPlayoutCore6.Commands
    ''' <summary>
    ''' The outcome of a command: what happened, a message for the user, and the value a command
    ''' returns (used by inline [[...]] commands and #if conditions).
    ''' </summary>
    Partial Public Structure PerformResult

        ''' <summary>
        ''' The kinds of outcome. The handlers name them in several ways; each alias below stands for
        ''' the same value, so a run stops or goes on alike whatever name a handler used. A new
        ''' PerformResult() is ok, as the handlers return it on success.
        ''' </summary>
        Public Enum ResultEnum
            ok = 0
            Success = ok
            Successful = ok
            Done = ok
            execute_success = ok
            Complete = ok
            CommandCompleted = ok
            CommandSuccessful = ok
            CommandProcessed = ok
            Accepted = ok
            MapToReceiver = ok
            fail = 2
            None = fail
            Failed = fail
            Failure = fail
            CommandFailed = fail
            NotOK = fail
            FailureGeneral = fail
            GeneralFailure = fail
            FailGeneralError = fail
            FailedUnknown = fail
            execute_failed = fail
            PublishingCmdFailed = fail
            Unknown = fail
            FailParameterInvalidMediaID = fail
            InvalidDatabaseIdentifier = fail
            StationNotOpen = fail
            StationNotValidOrOpen = fail
            InvalidStationId = fail
            NoIpAddress = fail
            ResourceNotFound = fail
            NotFound = fail
            NoSuchMethod = fail
            SpecifiedLocationNotFound = fail
            RejectedNonExistent = fail
            Rejected = fail
            InvalidComparison = fail
            invalidCommand = 3
            NoVerb = invalidCommand
            NoVerbGiven = invalidCommand
            NoVerbFailed = invalidCommand
            FailNoVerb = invalidCommand
            CommandNoVerb = invalidCommand
            verb_missing = invalidCommand
            verb_invalid = invalidCommand
            InvalidVerb = invalidCommand
            BadVerb = invalidCommand
            UnknownCommand = invalidCommand
            UnknownCommandVerb = invalidCommand
            CommandVerbNotFound = invalidCommand
            CommandVerbUnknown = invalidCommand
            CommandNotFound = invalidCommand
            FailCommandUnknown = invalidCommand
            NotRecognised = invalidCommand
            NoCommandline = invalidCommand
            NoParameters = invalidCommand
            NoParametersSupplied = invalidCommand
            NoParametersFailed = invalidCommand
            MissingParameters = invalidCommand
            ParametersMissing = invalidCommand
            ParametersRequired = invalidCommand
            NotEnoughParameters = invalidCommand
            verb_parameters_missing = invalidCommand
            verb_parameters_invalid = invalidCommand
            ParameterNotValid = invalidCommand
            InvalidParameter = invalidCommand
            InvalidParameters = invalidCommand
            InvalidParam = invalidCommand
            FailInvalidParameters = invalidCommand
            BadParameter = invalidCommand
            ParameterOutOfRange = invalidCommand
            ActionValueNotValid = invalidCommand
            abort = 4
            cancel = 5
            UserCancel = cancel
            UserCancelled = cancel
            InvalidIf = 6
            Information = 7
            NoError = Information
            NegativeResults = 8
            NotSupported = 9
            ThisCommandNotSupportedInMyriadCloud = NotSupported
            NotAllowed = 10
            [ReadOnly] = NotAllowed
            NotAvailable = 11
            AutomateNotRunning = NotAvailable
        End Enum

        Public Result As ResultEnum
        Public ResultMessage As String
        Public ReturnValue As Object
        ''' <summary>The command text as it was given, before #if resolution.</summary>
        Public CommandText As String

        ''' <param name="result">The command's return value; the handlers name it so.</param>
        Public Sub New(resultCode As ResultEnum, Optional resultMessage As String = Nothing, Optional result As Object = Nothing)
            Me.Result = resultCode
            Me.ResultMessage = resultMessage
            Me.ReturnValue = result
        End Sub

        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Result = ResultEnum.ok
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{Result} {ResultMessage}".Trim()
        End Function
    End Structure
End Namespace

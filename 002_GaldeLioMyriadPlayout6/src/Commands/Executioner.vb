' Runs command text on behalf of a Processor, either as one V8 script or line by line through the
' Processor's area handlers. PerformCommandInternalAsync normalises the text into lines and drops
' comment lines. If any line starts with #if, it lets a Parser rewrite the lines, and that
' Parser's value callback re-enters command execution. Each line's parameters are cut out by
' SplitParameters and GetUntilSectionEnding, and any [[...]] inline command inside them is run
' recursively before the line is dispatched by its scope. Nested and parser-driven calls pass
' setFinalResult False, so normally only the outer call publishes Result and Status.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Native
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports CommandResources = GaldeLio.MyriadPlayout6.My.Resources.CommandResources

Namespace Commands
  ''' <summary>
  ''' Ties the base class's execution contract to the concrete Processor, whose Handle* members do
  ''' the actual work for each command area.
  ''' </summary>
  Friend Class Executioner
    Inherits ExecutionerBase

#Region "Constructors"
    ''' <summary>
    ''' Being private, it leaves the Processor-taking constructor as the only way for other code to
    ''' create an instance.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Sub New(processor As Processor)
      MyBase.New()
      ' Goes through the overriding property, so the argument ends up cast to Processor there.
      Me.Processor = processor
    End Sub

#End Region

#Region "Processor"

    ''' <summary>
    ''' Typed as the concrete Processor so the dispatch code can reach its area handlers and
    ''' MetricsWatcher without casting.
    ''' </summary>
    Private _Processor As Processor
    ''' <summary><c>Processor</c> holds a strongly typed reference to the base class <c>Processor</c></summary>
    Public Overrides Property Processor As ProcessorBase
      Get
        Return _Processor
      End Get
      Set(value As ProcessorBase)
        ' The field is reassigned only when it is empty or the new value is not Equal to the
        ' current one.
        If (_Processor Is Nothing OrElse Not _Processor.Equals(value)) Then

          ' DirectCast throws InvalidCastException for any other ProcessorBase subtype; Nothing
          ' passes through and clears the field.
          _Processor = DirectCast(value, Processor)

        End If

      End Set
    End Property
#End Region

#Region "Parse Command"
    ''' <summary>
    ''' Splits on top-level commas only, keeping quoted and bracketed runs whole, quotes included.
    ''' For example, a[b,c],"x,y" gives a[b,c] and "x,y"; the caller strips the quotes later.
    ''' Nothing gives Nothing, and an empty string gives an empty array.
    ''' </summary>
    Private Function SplitParameters(commandLine As String) As String()
      If commandLine Is Nothing Then
        Return Nothing
      End If

      Dim parameters As New List(Of String)
      Dim inputString As String = Nothing

      Dim currentPosition As Integer = 0

      'Loop through characters
      Do While currentPosition < commandLine.Length
        Select Case commandLine(currentPosition)
          Case ControlChars.Quote
            ' Appends the whole quoted run including both quotes; GetUntilSectionEnding has
            ' already moved currentPosition past the closing quote.
            Dim untilQuote As String = GetUntilSectionEnding(commandLine, ControlChars.Quote, ControlChars.Quote, currentPosition, 0)
            inputString = inputString & untilQuote
          Case "["c
            ' Bracket sections may nest, so a[b[c,d]],e still splits only before e.
            Dim untilParameter As String = GetUntilSectionEnding(commandLine, "["c, "]"c, currentPosition, 0)
            inputString = inputString & untilParameter
          Case ","c
            ' Only a leading comma is skipped, because inputString is still Nothing there; later
            ' empty fields, as in a,,b, are kept as "".
            If inputString IsNot Nothing Then
              parameters.Add(inputString)
            End If
            inputString = ""
            currentPosition += 1
          Case Else
            inputString = inputString & commandLine.Substring(currentPosition, 1)
            currentPosition += 1
        End Select
      Loop

      ' Adds the last field; a trailing comma has set inputString to "", so a, yields a and "".
      If inputString IsNot Nothing Then
        parameters.Add(inputString)
      End If

      Return parameters.ToArray
    End Function

    ''' <summary>
    ''' GetUntilSectionEnding performs a seek of characters until a section ends, this can be a section starting with a - char and ending with a - char 
    ''' e.g. 'HELLO', (aka GetSection('HELLO'..'HELL' or 'HELLO' inclusive)
    ''' </summary>
    Private Function GetUntilSectionEnding(commandLine As String, sectionStartChar As Char, sectionEndChar As Char, ByRef currentPosition As Integer, iterationCount As Integer) As String
      'This needs to be a for loop as XML Attribute values can contain inline brackets, i.e. when nested commands are used 
      'e.g. <Add Id="TS(_Queued_XSLT_One.Transform[.\..\..\..\SupportFiles\Templates\SelectorCommand.xlst].)"/>

      If commandLine Is Nothing Then
        Return Nothing
      End If

      ' Returns the text from the start char at currentPosition through its matching end char,
      ' both included, and leaves currentPosition just past the end. For [a[b]c] from 0, the inner
      ' [b] is taken by recursion, the result is the whole string, and the position ends at 7.
      ' Without a closing char it returns the rest of the string with the position at Length.
      Dim returnValue As String = ""

      'On entering the method, the currentposition will be at the start bracket character
      returnValue = commandLine(currentPosition)
      currentPosition += 1

      'Loop from the current position to the end of the element
      Do While currentPosition < commandLine.Length

        ' The end char is tested before the start char, so when both are a quote the next quote
        ' closes the section and quotes never nest.
        Select Case commandLine(currentPosition)
          Case sectionEndChar
            returnValue = returnValue & commandLine(currentPosition)
            currentPosition += 1
            Exit Do
          Case sectionStartChar
            'Nested square bracket i.e. from Id="[QUEUED_XSLT_One.Transform[.\..\..\..\SupportFiles\Templates\SelectorCommand.xlst].]"/>
            'This method is "recursive" and will call itself until the last bracket character is found
            Dim recursiveCall As String = GetUntilSectionEnding(commandLine, sectionStartChar, sectionEndChar, currentPosition, iterationCount + 1)
            ' The recursive call has already advanced currentPosition past the inner section's
            ' end, so the loop continues after it.
            returnValue = returnValue & recursiveCall
          Case Else
            returnValue = returnValue & commandLine(currentPosition)
            currentPosition += 1
        End Select

      Loop

      Return returnValue
    End Function
#End Region

#Region "Parser"
    ''' <summary>
    ''' Value callback for the #if Parser: an item with no opening bracket is returned unchanged as
    ''' a literal, and anything else is executed as a command whose ReturnValue becomes the value.
    ''' </summary>
    Private Function ParserGetValueCallbackHandler(item As String, e As System.ComponentModel.CancelEventArgs) As Object


      If Not item.Contains("(") Then
        Return item
      End If

      ' all error messages will come back as return value of the function. only HandleCommand can abort execution.
      Dim result = Task.Run(Of PerformResult)(Function() PerformCommandInternalAsync(item, "", ProcessorBase.CommandSourceEnum.Parser, Nothing, False))
      ' Task.Run executes the command on a thread-pool thread, and WaitAll blocks the parser's
      ' thread until it finishes; an exception inside it comes out of WaitAll as an
      ' AggregateException.
      Task.WaitAll(result)
      ' Only abort cancels the parse; fail and other results just hand back whatever ReturnValue
      ' they carry.
      If result.Result.Result = PerformResult.ResultEnum.abort Then
        e.Cancel = True
      End If
      Return result.Result.ReturnValue
    End Function

#End Region

#Region ""
    ''' <summary>
    ''' Runs the given text in a fresh V8 engine and turns the outcome into a PerformResult; there
    ''' is no real awaiting, so the body completes synchronously.
    ''' </summary>
    Public Async Function PerformScriptCommandInternalAsync(version As ScriptTypeEnum, commandText As String) As Task(Of PerformResult)
      ___BRDebug.EnterMethod2(DebugMode.Commands, "")
      Dim scriptResult As PerformResult = Nothing
      Await Task.CompletedTask

      ' Only v6_p1 is handled; any other version returns the default PerformResult.
      Select Case version
        Case ScriptTypeEnum.v6_p1
          ' Clears the slot first so that a result left by an earlier script cannot be read back
          ' as this script's result.
          System.Runtime.Remoting.Messaging.CallContext.SetData("LastPerformResult", Nothing)

          Try
            'Only Invoked from the Inwire grid. 
            'Validation of Strings is now done in the WF Designer view. 
            Using engine As New Microsoft.ClearScript.V8.V8ScriptEngine(Microsoft.ClearScript.V8.V8ScriptEngineFlags.UseCaseInsensitiveMemberBinding)
              ' Scripts bind host members case-insensitively, void calls yield Nothing, and
              ' neither static host members nor extension methods are exposed.
              engine.VoidResultValue = Nothing
              engine.ExposeHostObjectStaticMembers = False
              engine.SuppressExtensionMethodEnumeration = True

              GaldeLio.MyriadPlayoutCore6.ScriptingHelper2.AddScriptObjectsToEngine(engine, _Processor)
              ' Matching is an exact case-sensitive substring test, so "function main ()" with a
              ' space falls through to ExecuteCommand instead.
              If commandText.Contains("function main()") Then
                engine.Evaluate(commandText)
                engine.Invoke("main")
              Else
                engine.ExecuteCommand(commandText)
              End If

              ' PerformResult is a value type here (it is used as a Nullable), so setting a field
              ' on the default value works without construction.
              scriptResult.Result = PerformResult.ResultEnum.ok
              Try
                ' When script code stored a PerformResult under LastPerformResult, it replaces the
                ' ok result wholesale, including its message and return value.
                Dim ndPerformResult As PerformResult? = CType(System.Runtime.Remoting.Messaging.CallContext.GetData("LastPerformResult"), PerformResult?)
                If ndPerformResult.HasValue Then
                  scriptResult = ndPerformResult.Value
                End If
              Catch ex As Exception
                ' cast issue
              End Try
            End Using

          Catch ex As Exception
            ' Any exception from engine setup, evaluation or the main call becomes fail, with the
            ' engine's message formatted into the resource text.
            scriptResult.Result = PerformResult.ResultEnum.fail
            scriptResult.ResultMessage = String.Format(CommandResources.ValueCommandsCaseSensitiveErrorText, ex.Message)
            ___BRDebug.AppendException2(ex)
          End Try


      End Select

      ___BRDebug.ExitMethod2(DebugMode.Commands, "")
      Return scriptResult
    End Function

#End Region

#Region "Perform Command"

    ''' <summary>Perfom a command within its Command Type</summary>
    ''' <param name="commandText">The Command to Perform</param>
    ''' <param name="commandCaption">The caption to identify the command in the log, if nothing, commandText will be used automatically.</param>
    ''' <returns>Command Result</returns>
    Public Overrides Async Function PerformCommandInternalAsync(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer, setFinalResult As Boolean) As Task(Of PerformResult)

      ' Nothing gives the value type's default result here; it is replaced on every path before
      ' being returned.
      Dim commandResult As PerformResult = Nothing

      ' The Integer sourceReference defaults to 0 when callers pass Nothing, so an inline call
      ' logs as 'InlineCommand:0'.
      Dim sourceText As String = String.Format("'{0}:{1}'", source, sourceReference)

      ___BRDebug.EnterMethod2(DebugMode.Commands, String.Format("Perform Command '{0}' due to '{1}'", commandCaption, sourceText))

      ' Busy is set on every call, nested ones included, while complete is set only by the paths
      ' below.
      Me.Status = StatusEnum.busy
      ' Holds the untouched input so every returned result reports the text as given, before
      ' line-break normalisation and #if rewriting.
      Dim CommandWithoutIF As String = commandText

      ' Empty or whitespace-only input returns cancel and publishes Me.Result even when
      ' setFinalResult is False.
      If String.IsNullOrWhiteSpace(commandText) Then
        ___BRDebug.ExitMethod2(DebugMode.Commands, "Command is empty")
        Dim returnresult As New PerformResult(PerformResult.ResultEnum.cancel)
        returnresult.CommandText = CommandWithoutIF
        commandResult = returnresult
        Me.Result = commandResult
        Me.Status = StatusEnum.complete
        Return Me.Result
      End If

      'Get rid of any linebreaks that aren't carriage returns
      commandText = commandText.Replace(vbCrLf, vbCr)
      ' CRLF is replaced first so that each Windows line break becomes a single CR, and then any
      ' remaining lone LF becomes CR too.
      commandText = commandText.Replace(vbLf, vbCr)

      commandResult = New PerformResult()
      Dim stopOnFail As Boolean = True
      Dim commandLines As List(Of String) = commandText.Split(ControlChars.Cr).ToList()
      ' Drops blank lines and lines starting with REMARK or "REM " in any case; the test is on the
      ' untrimmed line, so an indented REM or a bare REM is kept.
      commandLines.RemoveAll(Function(c) c.StartsWith("REMARK", StringComparison.InvariantCultureIgnoreCase) OrElse c.StartsWith("REM ", StringComparison.InvariantCultureIgnoreCase) OrElse String.IsNullOrWhiteSpace(c))
      ' A first line such as "const SCRIPT_VERSION = 6" collapses to the marker once spaces are
      ' removed; the remaining lines are rejoined with CR and run as one script.
      If commandLines.Count > 0 AndAlso String.Equals(commandLines.First.Replace(" ", ""), "constSCRIPT_VERSION=6", StringComparison.InvariantCultureIgnoreCase) Then
        commandResult = Await PerformScriptCommandInternalAsync(ScriptTypeEnum.v6_p1, Join(commandLines.Skip(1).ToArray, vbCr))
        If setFinalResult Then
          Me.Result = commandResult
        End If
        commandResult.CommandText = CommandWithoutIF
        ' Complete is set here even when setFinalResult is False.
        Me.Status = StatusEnum.complete
        ___BRDebug.ExitMethod2(DebugMode.Commands, commandResult.Result.ToString())
        Return commandResult
      Else


        'This line contains an "if" command, and it has to be performed first
        Dim ifCommand As Boolean = False
        'This line contains an inline command (in brackets), and it has to be performed first
        Dim inlineCommand As Boolean = False


        ' A single #if line is enough to hand the whole line list to the Parser, which returns the
        ' lines to execute; its callback evaluates bracketed command expressions along the way.
        If commandLines.Where(Function(c) c.StartsWith("#if", StringComparison.InvariantCultureIgnoreCase)).Any Then
          ifCommand = True

          Try
            Dim commandParser As New Parser With {.GetValueCallback = AddressOf ParserGetValueCallbackHandler}
            If commandParser.Parse(commandLines) Then
              commandLines = commandParser.Result
            Else
              ' A False return from Parse becomes InvalidIf with the parser's LastError, and it is
              ' published whatever setFinalResult says.
              ___BRDebug.ExitMethod2(DebugMode.Commands, "InvalidIf " & commandParser.LastError)
              Dim returnresult As New PerformResult(PerformResult.ResultEnum.InvalidIf, commandParser.LastError)
              returnresult.CommandText = CommandWithoutIF
              commandResult = returnresult
              Me.Result = commandResult
              Me.Status = StatusEnum.complete
              Return Me.Result
            End If
          Catch ex As Exception
            ' An exception from Parse or its callback also becomes InvalidIf, carrying the
            ' exception message.
            Dim returnresult As New PerformResult(PerformResult.ResultEnum.InvalidIf, ex.Message)
            returnresult.CommandText = CommandWithoutIF
            commandResult = returnresult
            Me.Result = commandResult
            Me.Status = StatusEnum.complete
            Return Me.Result
          End Try

        End If

        ' Stays False unless at least one non-empty line is dispatched, and that decides the
        ' cancel result after the loop.
        Dim completeCommand As Boolean = False
        For i As Integer = 0 To commandLines.Count - 1
          Dim commandLine As String = commandLines(i)


          ' Skips empty lines, which the Parser's result can still contain.
          If Not commandLine > "" Then
            Continue For
          End If

          completeCommand = True
          ___BRDebug.Append(String.Format("commandLine:{0}", commandLine), DebugMode.Commands, DebugIndent.None)
          Dim parameters As String() = Nothing


          Dim openBracketindex As Integer = commandLine.IndexOf("(")
          ' Parameters are read only when a bracket follows at least one character. For
          ' Media.Play(a, "b"), the trailing bracket is dropped and a, "b" is split.
          If openBracketindex > 0 Then
            Dim parametersString As String = commandLine.Substring(openBracketindex + 1).Trim()
            If parametersString.EndsWith(")") Then
              parametersString = parametersString.Substring(0, parametersString.Length - 1)
            End If
            parameters = SplitParameters(parametersString)
          End If

          If parameters IsNot Nothing Then
            For j As Integer = 0 To parameters.Count - 1
              Dim parameter = parameters(j)
              Dim TrimmedParameter As String = parameter.Trim
              ' Quotes are stripped only when the trimmed text both starts and ends with one, so
              ' "x"  becomes x; unquoted values keep their surrounding spaces, as in " b".
              If ((TrimmedParameter.Length >= 2) And
                  TrimmedParameter.StartsWith("""") And
                  TrimmedParameter.EndsWith("""")) Then
                parameter = TrimmedParameter.Substring(1, TrimmedParameter.Length - 2)
              End If
              parameters(j) = parameter
            Next
          End If

          If parameters Is Nothing Then
            ' Handlers always receive an array, empty when the line has no bracket.
            parameters = New String() {}
          End If

          'This Handle the special case of nested commands present in the Params to be passed to the given command 
          For index As Integer = 0 To parameters.Length - 1
            'Repeat until no nested command is left in the parameter
            Do
              Dim parameter As String = parameters(index)

              'Check for the presence of a nested command
              Dim sectionIndex As Integer = parameter.IndexOf("[[", StringComparison.InvariantCultureIgnoreCase)
              If sectionIndex < 0 Then
                Exit Do
              End If

              inlineCommand = True
              ' For the parameter "Title: [[TS.Current.Title]]", the section starts at 7 and the
              ' nested bracket recursion captures [[TS.Current.Title]]. Dropping the first two and
              ' last two characters then leaves TS.Current.Title to execute.
              Dim iCursor As Integer = sectionIndex
              'Extract the nested command : [[TS.Current.Title]]
              Dim sectionCode As String = GetUntilSectionEnding(parameter, "["c, "]"c, iCursor, 0)
              'Extract command text from its section: TS.Current.Title
              Dim sectionCommand As String = sectionCode.Substring(2)
              If sectionCommand.EndsWith("]]", StringComparison.InvariantCultureIgnoreCase) Then
                sectionCommand = sectionCommand.Substring(0, sectionCommand.Length - 2)
              End If

              'Execute the nested command if the command text is not empty 
              If sectionCommand > "" Then
                Try
                  ' The inline command runs with setFinalResult False so it does not publish its
                  ' result, and its own parameters may contain further inline commands.
                  Dim nestedCommandResult As PerformResult = Await PerformCommandInternalAsync(sectionCommand, "", ProcessorBase.CommandSourceEnum.InlineCommand, Nothing, False)
                  ' Replace swaps every occurrence of the section in the parameter, and the loop
                  ' rescans, so returned text that itself contains [[ is processed again.
                  If nestedCommandResult.Result = PerformResult.ResultEnum.ok Then
                    'replace the inline command by the result
                    parameters(index) = parameters(index).Replace(sectionCode, CStr(nestedCommandResult.ReturnValue))
                  Else
                    'replace the inline command by an empty string if it's not "ok"
                    parameters(index) = parameters(index).Replace(sectionCode, "")
                  End If

                Catch ex As Exception
                  'replace the inline command by an empty string if there was an error executing it 
                  parameters(index) = parameters(index).Replace(sectionCode, "")
                End Try
              Else
                'replace the inline command by an empty string if the execution returned an empty string 
                parameters(index) = parameters(index).Replace(sectionCode, sectionCommand)
                ' An empty section such as [[]] is removed and ends the scan for this parameter.
                Exit Do
              End If
            Loop
          Next

          ' The scope is everything before the first dot on the line.
          Dim scope As String = commandLine.Split(".".ToCharArray(), 2)(0)
          Dim verb As String = ""

          If commandLine.Length > scope.Length Then
            If openBracketindex > scope.Length Then
              ' For Players.Play(1,2), the scope is Players, the bracket is at 12 and the verb is
              ' Play; for Commands.IgnoreFails, with no bracket, the verb is IgnoreFails. A
              ' bracket before the first dot leaves the verb empty.
              verb = commandLine.Substring(scope.Length + 1, openBracketindex - (scope.Length + 1))
            ElseIf openBracketindex <= 0 Then
              verb = commandLine.Substring(scope.Length + 1)
            End If
          End If

          commandResult = New PerformResult()

          Dim area As AreaEnum = Nothing
          ' A failed TryParse leaves the enum's zero value, and numeric scope text also parses, so
          ' an unknown scope reaches the legacy branch only when zero is not one of the listed
          ' areas.
          [Enum].TryParse(scope, True, area)

          ' Tags each event with the verb and the call source, plus whether #if or inline commands
          ' occurred; the inline flag stays True for later lines once set.
          Dim metricsProperties As Dictionary(Of String, String) = Metrics.GetPropertiesFromPairsArray("verb", verb, "reason", sourceText)
          metricsProperties("commandHasIfStatement") = ifCommand.ToString()
          metricsProperties("commandHasInlineCommand") = inlineCommand.ToString()

          ' The line number is 1-based and counts lines after comment removal and #if rewriting.
          Dim metricsMeasurements As New Dictionary(Of String, Double) From {
            {"commandLineNumber", i + 1},
            {"commandLineCount", commandLines.Count}
            }

          ' Each branch records a metric and then calls the matching handler; several async
          ' handlers are blocked on with GetAwaiter().GetResult(), while Hardware and Mixer are
          ' awaited.
          Select Case area
            Case AreaEnum.Ai                          'Ai.Command(parm1,Param2....)
              Me._Processor.MetricsWatcher.TrackEvent("HandleAiCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleAiCommand(verb, parameters)
            Case AreaEnum.Commands
              Select Case verb.ToLower
                ' These verbs change how failures on later lines of this call are handled, and
                ' they are still forwarded to HandleCommandsCommand.
                Case "StopOnFail".ToLower
                  stopOnFail = True
                Case "IgnoreFails".ToLower
                  stopOnFail = False
              End Select

              Me._Processor.MetricsWatcher.TrackEvent("HandleCommandsCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleCommandsCommand(verb, parameters)
            Case AreaEnum.External
              Me._Processor.MetricsWatcher.TrackEvent("HandleExternalCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleExternalCommand(verb, parameters)
            Case AreaEnum.Remote
              Me._Processor.MetricsWatcher.TrackEvent("HandleRemoteCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleRemoteCommand(verb, parameters)
            Case AreaEnum.System
              ' The System event is the only one tracked without properties or measurements.
              Me._Processor.MetricsWatcher.TrackEvent("HandleSystemCommand")
              commandResult = Me._Processor.HandleSystemCommand(verb, parameters)
            Case AreaEnum.Layouts                     'Layouts.Command(parm1,Param2....)
              Me._Processor.MetricsWatcher.TrackEvent("HandleLayoutsCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleLayoutsCommand(verb, parameters)

            Case AreaEnum.Favourites                     'Favourites.Command(parm1,Param2....)
              Me._Processor.MetricsWatcher.TrackEvent("HandleFavouritesCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleFavouritesCommandAsync(verb, parameters).GetAwaiter.GetResult()

            Case AreaEnum.Station                     'Station.Command(parm1,Param2....)
              Me._Processor.MetricsWatcher.TrackEvent("HandleStationCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleStationCommandAsync(verb, parameters).GetAwaiter.GetResult()
            Case AreaEnum.Media
              Me._Processor.MetricsWatcher.TrackEvent("HandleMediaCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleMediaCommand(verb, parameters)
            Case AreaEnum.Log
              Me._Processor.MetricsWatcher.TrackEvent("HandleLogCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleLogCommand(verb, parameters)

            Case AreaEnum.PadView
              Me._Processor.MetricsWatcher.TrackEvent("HandlePadViewCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandlePadViewCommandAsync(verb, parameters).GetAwaiter.GetResult()

            Case AreaEnum.LogView
              Me._Processor.MetricsWatcher.TrackEvent("HandleLogViewCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleLogViewCommand(verb, parameters)

            Case AreaEnum.SegEditView
              Me._Processor.MetricsWatcher.TrackEvent("HandleSegEditViewCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleSegEditViewCommand(verb, parameters)

            Case AreaEnum.MediaItemInfoView
              Me._Processor.MetricsWatcher.TrackEvent("HandleMediaItemInfoViewCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleMediaItemInfoViewCommand(verb, parameters)

            Case AreaEnum.Qae
              Me._Processor.MetricsWatcher.TrackEvent("HandleQaeCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleQaeCommandAsync(verb, parameters).GetAwaiter.GetResult()

            Case AreaEnum.Players    'Players.Command
              ' Without a media engine the line fails with a resource message and no metric is
              ' recorded.
              If My.Application?.MediaEngine Is Nothing Then
                commandResult = New PerformResult(PerformResult.ResultEnum.fail, CommandResources.NoMediaEngineAvailableText)
              Else
                Me._Processor.MetricsWatcher.TrackEvent("HandlePlayersCommand", metricsProperties, metricsMeasurements)
                commandResult = Me._Processor.HandlePlayersCommandAsync(verb, parameters).GetAwaiter.GetResult()
              End If

            Case AreaEnum.Recorder 'Recorder.Command(parm1,Param2....)
              If My.Application?.MediaEngine Is Nothing Then
                commandResult = New PerformResult(PerformResult.ResultEnum.fail, CommandResources.NoMediaEngineAvailableText)
              Else
                Me._Processor.MetricsWatcher.TrackEvent("HandleRecorderCommand", metricsProperties, metricsMeasurements)
                commandResult = Me._Processor.HandleRecorderCommand(verb, parameters)
              End If

            Case AreaEnum.Hardware
              If My.Application?.HardwareManager Is Nothing Then
                commandResult = New PerformResult(PerformResult.ResultEnum.fail, CommandResources.NoHardwareManagerAvailableText)
              Else
                Me._Processor.MetricsWatcher.TrackEvent("HandleHardwareCommandAsync", metricsProperties, metricsMeasurements)
                commandResult = Await Me._Processor.HandleHardwareCommandAsync(verb, parameters)
              End If

            Case AreaEnum.Mixer
              If My.Application?.MixerInterface Is Nothing Then
                commandResult = New PerformResult(PerformResult.ResultEnum.fail, CommandResources.NoMixerManagerAvailableText)
              Else
                Me._Processor.MetricsWatcher.TrackEvent("HandleMixerCommandAsync", metricsProperties, metricsMeasurements)
                commandResult = Await Me._Processor.HandleMixerCommandAsync(verb, parameters)
              End If

            Case AreaEnum.OnAir
              Me._Processor.MetricsWatcher.TrackEvent("HandleOnAirCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleOnAirCommand(verb, parameters)

            Case AreaEnum.Splits
              Me._Processor.MetricsWatcher.TrackEvent("HandleSplitsCommand", metricsProperties, metricsMeasurements)
              commandResult = Me._Processor.HandleSplitsCommandAsync(verb, parameters).GetAwaiter.GetResult()

            Case Else
              'don't call cleanup after loading legacy command
              'we need to leave this in a state
              'where an external process can retrigger command completed
              'when the current command has finished
              Me._Processor.MetricsWatcher.TrackEvent("HandleLegacyCommand", metricsProperties, metricsMeasurements)
              ' Legacy handling receives the whole line, caption and source text instead of a
              ' parsed verb and parameters.
              commandResult = Me._Processor.HandleLegacyCommandAsync(commandLine, commandCaption, sourceText).GetAwaiter.GetResult()

          End Select

          ' fail and invalidCommand end the loop unless IgnoreFails is in force; abort always ends
          ' it; ok moves on to the next line.
          Select Case commandResult.Result
            Case PerformResult.ResultEnum.fail, PerformResult.ResultEnum.invalidCommand
              'if this command failed, halt script unless fails are ignored
              If stopOnFail Then
                Exit For
              End If
            Case PerformResult.ResultEnum.abort
              Exit For
            Case PerformResult.ResultEnum.ok
              'if this command was successful, continue with the next line
            Case Else
              ' Any other result, such as cancel or InvalidIf, stops the remaining lines.
              Exit For
          End Select

        Next

        If Not completeCommand Then
          ' Reached when no line was dispatched, for example when every line was a comment or the
          ' Parser produced only empty lines.
          commandResult.Result = PerformResult.ResultEnum.cancel
        End If

        ' commandResult is the last dispatched line's result, labelled with the original text.
        commandResult.CommandText = CommandWithoutIF

        If setFinalResult Then
          ' Only calls asking for a final result publish it; nested inline and parser calls leave
          ' the outer Result untouched.
          Me.Result = commandResult
          Me.Status = StatusEnum.complete
        End If


      End If

      ___BRDebug.ExitMethod2(DebugMode.Commands, commandResult.Result.ToString())

      Return commandResult

    End Function

#End Region

  End Class

End Namespace

' Executes one scripted system command and returns its outcome as a PerformResult carrying a
' result code, optional text and an optional value. The verb is matched case-insensitively against
' SystemCommandTypeEnum, and a single Select Case sends control to a branch that checks its own
' arguments and returns directly. Several branches refuse to run while AzureStorage reports a
' cloud connection. Commands that touch the UI go through DispatchService: the alert is queued
' without waiting, while the confirmation blocks until the user answers. The other branches read
' application state (the current user, shared settings, the notification manager) or the system
' clock and file system.
Imports GaldeLio.Common6.Logging
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.Common6
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods

Namespace Commands

    Partial Public Class Processor
        Inherits ProcessorBase

        ''' <summary>
        ''' Runs one scripted system command named by objectVerb, with its arguments in
        ''' parametersArray, and reports the outcome as a PerformResult; every branch returns, and
        ''' failures come back as a result code and text rather than as exceptions.
        ''' </summary>
        Public Overrides Function HandleSystemCommand(objectVerb As String, parametersArray() As String) As PerformResult

            ' A null, empty or whitespace-only verb is rejected before parsing, so every later
            ' branch can assume a non-blank verb.
            If String.IsNullOrWhiteSpace(objectVerb) Then
                Debug.Print("failed, no Verb")
                Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
            End If

            ' Enum.TryParse leaves this variable at 0 when parsing fails, so an unrecognised verb
            ' reaches whichever case, if any, has value 0, and otherwise Case Else. A numeric verb
            ' string also parses, and an undefined number falls through to Case Else.
            Dim systemCommand As SystemCommandTypeEnum = 0
            System.Enum.TryParse(Of SystemCommandTypeEnum)(objectVerb, True, systemCommand)

            Select Case systemCommand
                Case SystemCommandTypeEnum.[Error]
                    Dim messageText As String

                    ' The cloud check runs before the argument check, so in the cloud this returns
                    ' NotSupported even when the message is missing.
                    If AzureStorage.IsConnected Then
                        Debug.Print("failed, command not supported in Myriad Cloud")
                        Return New PerformResult(PerformResult.ResultEnum.NotSupported, CommandResources.ThisCommandNotSupportedInMyriadCloudText)
                    End If

                    ' Only the first element is used; any further parameters are ignored.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        Debug.Print("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.NoParametersRequireMessagetextText)
                    Else  ' all is OK

                        messageText = parametersArray(0)

                        ' InvokeAsync queues the alert on the dispatcher and does not wait, so OK
                        ' is returned before the user has seen or dismissed it. The lambda
                        ' captures messageText, which is assigned only once and so keeps the value
                        ' the alert shows.
                        DispatchService.InvokeAsync(Sub()
                                                        UserActionNeededHandler.ShowInAlert(messageText)
                                                    End Sub)

                        Debug.Print($"showing {messageText}")
                        Return New PerformResult(PerformResult.ResultEnum.OK)
                    End If

                Case SystemCommandTypeEnum.Question
                    Dim messageText As String
                    If AzureStorage.IsConnected Then
                        Debug.Print("failed, command not supported in Myriad Cloud")
                        Return New PerformResult(PerformResult.ResultEnum.NotSupported, CommandResources.ThisCommandNotSupportedInMyriadCloudText)
                    End If
                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        Debug.Print("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.NoParametersRequireMessagetextText)
                    Else  ' all is OK

                        ' As with the alert, only the first element is shown and the rest are
                        ' ignored.
                        messageText = parametersArray(0)

                        Dim messageBoxResult As MessageBoxResult

                        Try
                            ' Invoke is synchronous, so this call blocks the command until the
                            ' user closes the dialog, and messageBoxResult is assigned inside the
                            ' lambda before it is read below.
                            DispatchService.Invoke(Sub()
                                                       messageBoxResult = Telerik.Windows.Controls.RadWindow.Confirm(messageText)

                                                   End Sub)

                            ' The text slot carries the button's enum name, for example "Cancel",
                            ' so a script can tell which negative answer was given.
                            Dim retVal As PerformResult = New PerformResult(PerformResult.ResultEnum.OK, "", messageBoxResult.ToString)

                            Select Case messageBoxResult

                                ' OK and Yes both count as a positive answer; No, Cancel, None and
                                ' any other value map to NegativeResults.
                                Case MessageBoxResult.OK, MessageBoxResult.Yes
                                    retVal.Result = PerformResult.ResultEnum.OK

                                Case Else
                                    retVal.Result = PerformResult.ResultEnum.NegativeResults

                            End Select

                            Debug.Print($"message box result {retVal.ToString}")

                            Return retVal
                        Catch ex As Exception
                            Debug.Print($"Exception {ex.Message}")
                            Return New PerformResult(PerformResult.ResultEnum.InvalidComparison, ex.Message)
                        End Try


                    End If

                Case SystemCommandTypeEnum.IsMyriadLive
                    If AzureStorage.IsConnected Then
                        Debug.Print("failed, command not supported in Myriad Cloud")
                        Return New PerformResult(PerformResult.ResultEnum.NotSupported, CommandResources.ThisCommandNotSupportedInMyriadCloudText)
                    End If
                    ' "Live" is decided only by whether a user is signed in to the application; no
                    ' server is contacted here.
                    Dim result As Boolean = My.Application.CurrentUser IsNot Nothing
                    Debug.Print($"result: {result.ToString}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.IsMyriadLiveOrLocal
                    If AzureStorage.IsConnected Then
                        Debug.Print("failed, command not supported in Myriad Cloud")
                        Return New PerformResult(PerformResult.ResultEnum.NotSupported, CommandResources.ThisCommandNotSupportedInMyriadCloudText)
                    End If
                    ' Same test as IsMyriadLive, so both verbs return the same value.
                    Dim result As Boolean = My.Application.CurrentUser IsNot Nothing
                    Debug.Print($"result: {result.ToString}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.IsUserOrGroup
                    If AzureStorage.IsConnected Then
                        Debug.Print("failed, command not supported in Myriad Cloud")
                        Return New PerformResult(PerformResult.ResultEnum.NotSupported, CommandResources.ThisCommandNotSupportedInMyriadCloudText)
                    End If
                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        Debug.Print("failed, missing LoginName")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.SystemParametersRequiredLoginNameText)
                    End If

                    ' Only the first parameter is read as the login name.
                    Dim loginName As String = parametersArray(0)
                    If String.IsNullOrWhiteSpace(loginName) Then
                        Debug.Print("failed, invalid loginName")
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, CommandResources.SystemInvalidLoginNameText)
                    End If
                    Dim result As Boolean = False

                    ' The result is True only when the name matches the signed-in user's login,
                    ' compared with the invariant culture and ignoring case; with nobody signed in
                    ' the result stays False. CurrentUser must be a Contact, since DirectCast
                    ' throws otherwise and this branch has no Try.
                    If My.Application.CurrentUser IsNot Nothing AndAlso loginName.Equals(DirectCast(My.Application.CurrentUser, Contact).LoginName, System.StringComparison.InvariantCultureIgnoreCase) Then
                        result = True
                    End If

                    Debug.Print($"result: {result.ToString}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)


                Case SystemCommandTypeEnum.GetMyriadLoginName
                    ' Null-conditional access yields an empty string when the application, the
                    ' user or the login name is missing, so this never returns Nothing. Unlike the
                    ' checks above, this verb and the name verbs below also run in the cloud.
                    Dim result As String = If(My.Application?.CurrentUser?.LoginName, "")
                    Debug.Print($"result: {result.ToString}")

                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetMyriadFullName
                    Dim result As String = If(My.Application?.CurrentUser?.Name, "")
                    Debug.Print($"result: {result.ToString}")

                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetMyriadFirstName
                    ' The full name is split on single spaces and the first piece kept, so "A B C"
                    ' gives "A" and a one-word name is returned unchanged.
                    Dim result As String = If(My.Application?.CurrentUser?.Name, "")
                    ' The split runs only for a non-empty name; an empty name is returned as is.
                    If result > "" Then
                        result = If(result.Split({" "c}).FirstOrDefault, "")
                    End If
                    Debug.Print($"result: {result.ToString}")

                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetMyriadLastName
                    Dim result As String = If(My.Application?.CurrentUser?.Name, "")
                    If result > "" Then
                        ' Keeps the last space-separated piece, so "A B C" gives "C", and a
                        ' one-word name gives the same word as GetMyriadFirstName.
                        result = If(result.Split({" "c}).LastOrDefault, "")
                    End If
                    Debug.Print($"result: {result.ToString}")

                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)


                Case SystemCommandTypeEnum.[Notification]
                    'System_Notification  99001,Out of Bound tractors,Clientname  99099,Out of Bound tractors,Clientname
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        Debug.Print("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.MissingParametersRequiresCustommessagenumberTitleLongtextText)
                    Else
                        ' Val reads only the leading numeric part of the text and gives 0 when
                        ' there is none, so a bad number silently becomes 0 instead of failing.
                        Dim numVal As Double = Val(parametersArray(0))
                        Dim params As New NotificationParams
                        params.Title = parametersArray(1)
                        params.LongText = parametersArray(2)
                        If My.Application?.MyriadDatabase?.NotificationManager IsNot Nothing Then
                            ' The notification code is 99100 plus the given number, so "5" sends
                            ' code 99105. The send is started without awaiting, and OK is returned
                            ' even when no notification manager exists and nothing is sent.
                            My.Application.MyriadDatabase.NotificationManager.SendNotificationAsync(99100 + numVal, Nothing, params)
                        End If
                        Debug.Print($"sent ""{params.Title}")
                        Return New PerformResult(PerformResult.ResultEnum.OK)
                    End If

                Case SystemCommandTypeEnum.FileExists
                    Try
                        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                            Debug.Print("failed, no parameters")
                            Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.MissingParametersRequiresFilenameText)
                        Else
                            ' File.Exists returns False for a missing, empty or malformed path
                            ' instead of throwing, and a relative path is resolved against the
                            ' process's current directory.
                            Dim result As Boolean = System.IO.File.Exists(parametersArray(0))
                            Debug.Print($"returning {result}")
                            Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)
                        End If
                    Catch ex As Exception
                        Debug.Print($"Exception {ex.Message}")
                        Return New PerformResult(PerformResult.ResultEnum.InvalidComparison, ex.Message)
                    End Try


                Case SystemCommandTypeEnum.GetMachineName
                    If AzureStorage.IsConnected Then
                        Debug.Print("failed, command not supported in Myriad Cloud")
                        Return New PerformResult(PerformResult.ResultEnum.NotSupported, CommandResources.ThisCommandNotSupportedInMyriadCloudText)
                    End If
                    ' Returns the NetBIOS name of the machine this process runs on, which is why
                    ' the branch is refused in the cloud.
                    Dim result As String = Environment.MachineName
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetLocation
                    ' Read straight from shared settings with no null check; the returned string
                    ' is whatever LocationId holds.
                    Dim result As String = My.Application.SharedSettings.LocationId
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)


                Case SystemCommandTypeEnum.GetDate, SystemCommandTypeEnum.GetUTCDate
                    'Getdate '#dd-MM-yyyy#
                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        Debug.Print("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.NoParametersRequireDateformatText)
                    End If
                    ' The format is a standard .NET date format string; the comment above shows an
                    ' older #...# form, but the text is passed to ToString exactly as received.
                    Dim format As String = parametersArray(0)

                    ' The two verbs share this branch and differ only in the clock read: local
                    ' time for GetDate, UTC for GetUTCDate.
                    Dim DDD As Date = If(systemCommand = SystemCommandTypeEnum.GetDate, Date.Now, Date.UtcNow)
                    Debug.Print($"Getting Date in format '{format}'")
                    Try
                        ' Formatting uses the current culture, so "HH:mm" gives a 24-hour time
                        ' such as "14:05", while an invalid format throws and is returned as
                        ' InvalidComparison.
                        Dim result As String = DDD.ToString(format)
                        Debug.Print($"returning {result}")
                        Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)
                    Catch ex As Exception
                        Debug.Print($"Exception {ex.Message}")
                        Return New PerformResult(PerformResult.ResultEnum.InvalidComparison, ex.Message)
                    End Try

                Case SystemCommandTypeEnum.GetDateOffset, SystemCommandTypeEnum.GetUTCDateOffset
                    'GetdateOffset  month,-6,#dd-MM-yyyy#
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        Debug.Print("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.NoParametersRequireIntervalNumberDateformatText)
                    End If
                    ' Parameters are positional: interval name, amount, format. The format is read
                    ' here but only applied inside the Try below.
                    Dim format As String = parametersArray(2)
                    Dim DDD As Date = If(systemCommand = SystemCommandTypeEnum.GetDateOffset, Date.Now, Date.UtcNow)
                    Try
                        Dim _interval As DateInterval
                        ' The interval must name a VB DateInterval member, matched ignoring case,
                        ' for example "month" or "Day"; otherwise the reply lists the valid names.
                        If Not System.Enum.TryParse(Of DateInterval)(parametersArray(0), True, _interval) Then
                            Debug.Print("failed, interval is not a valid value ")
                            Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, String.Format(CommandResources.IntervalWasNotValidValueColonText, ProcessorBase.GetValidDateIntervalString))

                        End If

                        Dim _number As Double
                        ' The amount is parsed with the current culture and may be negative or
                        ' fractional.
                        If Not Double.TryParse(parametersArray(1), _number) Then
                            Debug.Print("failed, number is not a valid value ")
                            Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, CommandResources.NumberWasNotValidValueText)
                        End If

                        Debug.Print($"Getting Date with Offset {_interval},{_number} in format '{format}'")
                        ' Example: "month,-6,dd-MM-yyyy" moves the current date back six months
                        ' and formats it. A result outside the DateTime range throws and is
                        ' reported as InvalidComparison.
                        Dim result As String = DateAdd(_interval, _number, DDD).ToString(format)
                        Debug.Print($"returning {result}")
                        Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)
                    Catch ex As Exception
                        Debug.Print($"Exception {ex.Message}")
                        Return New PerformResult(PerformResult.ResultEnum.InvalidComparison, ex.Message)
                    End Try

                Case SystemCommandTypeEnum.GetHour
                    ' Each field verb below reads the clock separately, so calling GetHour and
                    ' then GetMinute across a boundary can mix values from two different moments.
                    Dim result As Integer = Date.Now.Hour
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetUTCHour ' this command is reserv for future use, to be used if we change location to use utc time rather then local time
                    ' Reads local time, so the value equals GetHour.
                    Dim result As Integer = Date.Now.Hour
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetMinute
                    Dim result As Integer = Date.Now.Minute
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetUTCMinute ' this command is reserv for future use, to be used if we change location to use utc time rather then local time
                    ' Reads local time, the same as GetMinute.
                    Dim result As Integer = Date.Now.Minute
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)


                Case SystemCommandTypeEnum.GetSecond
                    Dim result As Integer = Date.Now.Second
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetUTCSecond ' this command is reserv for future use, to be used if we change location to use utc time rather then local time
                    ' Reads local time, the same as GetSecond.
                    Dim result As Integer = Date.Now.Second
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetYear
                    Dim result As Integer = Date.Now.Year
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetUTCYear ' this command is reserv for future use, to be used if we change location to use utc time rather then local time
                    ' Reads local time, the same as GetYear.
                    Dim result As Integer = Date.Now.Year
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetMonth
                    ' Month is 1 to 12.
                    Dim result As Integer = Date.Now.Month
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetUTCMonth ' this command is reserv for future use, to be used if we change location to use utc time rather then local time
                    ' Reads local time, the same as GetMonth.
                    Dim result As Integer = Date.Now.Month
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)


                Case SystemCommandTypeEnum.GetDay
                    Dim result As Integer = Date.Now.Day
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetUTCDay ' this command is reserv for future use, to be used if we change location to use utc time rather then local time
                    ' Reads local time, the same as GetDay.
                    Dim result As Integer = Date.Now.Day
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetDayOfWeekText
                    ' The enum name is returned, so the text is the English day name, such as
                    ' "Monday", whatever the current culture.
                    Dim result As String = Date.Now.DayOfWeek.ToString
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetUTCDayOfWeekText
                    ' Unlike the UTC field verbs above, this one does read UtcNow, so near
                    ' midnight it can differ from GetDayOfWeekText.
                    Dim result As String = Date.UtcNow.DayOfWeek.ToString
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetDayOfWeek
                    ' Numbering follows System.DayOfWeek: Sunday is 0 and Saturday is 6.
                    Dim result As Integer = Convert.ToInt32(Date.Now.DayOfWeek)
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case SystemCommandTypeEnum.GetUTCDayOfWeek
                    ' Uses UtcNow with the same 0 to 6 numbering as GetDayOfWeek.
                    Dim result As Integer = Convert.ToInt32(Date.UtcNow.DayOfWeek)
                    Debug.Print($"returning {result}")
                    Return New PerformResult(PerformResult.ResultEnum.OK, result:=result)

                Case Else
                    Debug.Print($"failed, unknown command")
                    ' Parsed values with no case of their own end here, and the reply includes the
                    ' verb exactly as the caller sent it.
                    Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

            End Select

        End Function

    End Class

End Namespace

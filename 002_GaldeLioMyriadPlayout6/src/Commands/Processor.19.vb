' Routes a station command verb to the matching action and returns the outcome as a PerformResult.
' The action is one of: report the loaded station's id, open or close stations, look up a
' station's name or its On Air Controller location, or start and stop Internet encoders. The verb
' is parsed case-insensitively into StationCommandTypeEnum. StationID needs no parameters; every
' other verb needs parameter 1, which GetStationId turns into a station id. Open and close calls
' go through My.Application's Dispatcher, and the checks read the shared ActiveStations
' dictionary. Each return path calls Debug.ExitMethod first, so the log always pairs with the
' EnterMethod call.
Option Explicit On
Option Strict On

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadMediaEngineCore6

Namespace Commands

    Partial Public Class Processor
        Inherits MyriadPlayoutCore6.Commands.ProcessorBase

#Region "Station Commands"

        ''' <summary>
        ''' Handles the Station command.
        ''' </summary>
        ''' <param name="objectVerb">The command verb.</param>
        ''' <param name="parametersArray">Param 1 should specify the StationId.</param>
        ''' <returns>Result of the command as a String.</returns>
        Public Overrides Async Function HandleStationCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of MyriadPlayoutCore6.Commands.PerformResult)
            ' Every return below is preceded by a matching Debug.ExitMethod, so any new return
            ' path must also call it to keep the enter/exit trace balanced.
            Debug.EnterMethod()

            ' An empty or whitespace verb is rejected before parsing, so the parsing step never
            ' sees blank input.
            If String.IsNullOrWhiteSpace(objectVerb) Then
                Debug.ExitMethod("failed, no Verb")
                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.ResourceNotFound, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
            End If

            ' parse the verb into enum
            Dim cmd As MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum = Nothing
            ' Matching ignores case, so "open" and "OPEN" both select Open. The Boolean that
            ' TryParse returns is not inspected, so cmd keeps whatever value TryParse leaves in
            ' it, and the Select statements below decide how that value is handled.
            [Enum].TryParse(objectVerb, True, cmd)

            ' MyApp and My.Application refer to the same application object; some branches use one
            ' and some the other.
            Dim MyApp = My.Application

            Select Case cmd
                ' StationID is the only verb handled before the parameter check, so it works with
                ' no parameters at all.
                Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.StationID
                    ' #10595 return stationID

                    ' determine the stationId of the single loaded and project
                    If My.Application.PlayoutSettings.MultiStationEnabled Then
                        ' In multi-station mode there is no single station whose id could be
                        ' returned, so the value slot carries -1 alongside NotAllowed.
                        Debug.ExitMethod("failed, cannot return StationID in Multi-Station Mode")
                        Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotAllowed,
                                                                             MyriadPlayoutCore6.My.Resources.CommandResources.StationCannotReturnStationIdInMultiStationModeText,
                                                                             -1)
                    End If

                    ' verify a station is open
                    If MyApp.ActiveStations.Count = 0 Then
                        ' Having no open station counts as Done rather than a failure, with -1 as
                        ' the value, so callers must check the value to tell this apart from a
                        ' real id.
                        Debug.ExitMethod("no station is open")
                        Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done,
                                                                             MyriadPlayoutCore6.My.Resources.CommandResources.StationNoStationOpenText,
                                                                             -1)
                    End If

                    ' return the stationId of the single loaded station
                    Dim stationId As Integer = MyApp.ActiveStations.Values.First.StationInfo.StationId
                    ' The id comes from the first entry of ActiveStations.Values and is returned
                    ' as the result value with an empty message.
                    Debug.ExitMethod("result: " & stationId.ToString)
                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done,
                                                                         "",
                                                                         stationId)

                ' Every verb other than StationID reaches this branch and needs a station id in
                ' parameter 1.
                Case Else
                    ' commands that require a StationId parameter
                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ' A null or empty parameter array stops here, before GetStationId is
                        ' called, so parametersArray(0) below is always present.
                        Debug.ExitMethod("failed, no parameters")
                        Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotEnoughParameters,
                                                                             Localisation.My.Resources.GeneralResources.NoParametersText)
                    End If

                    ' set StationId from parameter
                    Dim stationId As Integer = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), True)

                    ' The id from GetStationId is used as-is by each verb. Close reads -1 as "all
                    ' open stations", and Open rejects any negative value.
                    Select Case cmd
                        ' Open runs its checks in a fixed order before anything is started:
                        ' multi-station mode, id range, already open, station limit, then whether
                        ' the database has the station.
                        Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.Open
                            If My.Application.PlayoutSettings.MultiStationEnabled Then
                                Debug.ExitMethod("failed, cannot open/close stations in Multi-Station Mode")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotAllowed,
                                                                                     MyriadPlayoutCore6.My.Resources.CommandResources.StationCannotOpenCloseStationsInMultiStationModeText)
                            End If

                            ' Negative ids are rejected before any dictionary lookup, and the
                            ' message lists the valid ids from GetValidStationIdsString.
                            If stationId < 0 Then
                                Debug.ExitMethod("failed, invalid stationId: " & stationId)
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotEnoughParameters,
                                                                                     String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.StationInvalidStationIdValidValuesColonText, GetValidStationIdsString()))
                            End If

                            ' verify not already running
                            If MyApp.ActiveStations.ContainsKey(stationId) Then
                                ' Opening a station that is already open reports Done, so sending
                                ' Open twice has no further effect.
                                Debug.ExitMethod("nothing to do, already open")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done,
                                                                                     MyriadPlayoutCore6.My.Resources.CommandResources.StationAlreadyOpenText)
                            End If

                            ' The limit is inclusive. For example, with MaximumNumberQae = 1 and
                            ' one station already open, Count 1 >= 1, so the request returns
                            ' Information and nothing is opened.
                            If MyApp.ActiveStations.Count >= MyApp.AllowedFeatures.MaximumNumberQae Then
                                Debug.ExitMethod("Maximum number of stations are already open")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                                                                     MyriadPlayoutCore6.My.Resources.CommandResources.StationMaximumNumberStationsAreAlreadyOpenText)
                            End If

                            ' ensure station exists
                            Dim station As MyriadCore6.Directory.SystemObject = Nothing
                            ' The database lookup both confirms the id exists and supplies the
                            ' SystemObject that TryOpenStationAsync needs, so this check must stay
                            ' ahead of the open call.
                            If Not MyApp.MyriadDatabase.Stations.TryGetValue(stationId, station) Then
                                Debug.ExitMethod("failed, invalid stationId: " & stationId)
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotEnoughParameters,
                                                                                     String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.StationInvalidStationIdValidValuesColonText, GetValidStationIdsString()))
                            End If

                            ' open the station
                            Dim result As Boolean = Await MyApp.Dispatcher.Invoke(Function()
                                                                                      ' Dispatcher.Invoke runs this lambda on the
                                                                                      ' dispatcher's thread and hands back the Task from
                                                                                      ' TryOpenStationAsync. The Await above then waits on
                                                                                      ' that task for the Boolean result.
                                                                                      Return MyApp.TryOpenStationAsync(station)
                                                                                  End Function)
                            Debug.ExitMethod("result: " & result.ToString)
                            ' A failed open maps to Information rather than an error code, and
                            ' neither outcome carries a message.
                            Return New MyriadPlayoutCore6.Commands.PerformResult(If(result, MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done, MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information))

                        ' Close also refuses to act in multi-station mode, then treats "nothing
                        ' open" and "this station not open" as successful no-ops.
                        Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.Close
                            If My.Application.PlayoutSettings.MultiStationEnabled Then
                                Debug.ExitMethod("failed, cannot open/close stations in Multi-Station Mode")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotAllowed,
                                                                                     MyriadPlayoutCore6.My.Resources.CommandResources.StationCannotOpenCloseStationsInMultiStationModeText)
                            End If

                            ' verify not already stopped
                            If MyApp.ActiveStations.Count = 0 Then
                                ' When no station is open there is nothing to close, so this
                                ' returns Done before stationId is even examined.
                                Debug.ExitMethod("nothing to do, no station is open anyway")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done,
                                                                                     MyriadPlayoutCore6.My.Resources.CommandResources.StationNothingToDoNoStationOpenText)
                            End If

                            ' A stationId of -1 closes every open station, one at a time, each
                            ' through the dispatcher.
                            If stationId = -1 Then
                                ' close all stations
                                Dim result As Boolean = False
                                ' result becomes True if at least one close succeeds. For example,
                                ' with three open stations where only one close returns True, the
                                ' overall result is Done.
                                For Each station In MyApp.ActiveStations.Values
                                    If Await MyApp.Dispatcher.Invoke(Function()
                                                                         ' NotifyClients:=True is passed for each station
                                                                         ' here, just as in the single-station close below.
                                                                         Return MyApp.CloseStationAsync(station.StationInfo.StationId, NotifyClients:=True)
                                                                     End Function) Then result = True
                                Next
                                Debug.ExitMethod("result: " & result.ToString)
                                ' Information is returned only when every individual close
                                ' returned False.
                                Return New MyriadPlayoutCore6.Commands.PerformResult(If(result, MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done, MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information))
                            End If

                            ' verify loaded
                            If Not MyApp.ActiveStations.ContainsKey(stationId) Then
                                ' Asking to close a station that isn't open is reported as Done,
                                ' carrying the database resource's "not open" message.
                                Debug.ExitMethod("success, station is not open")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done,
                                                                                     MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
                            End If

                            ' close the station
                            Dim result2 As Boolean = Await MyApp.Dispatcher.Invoke(Function()
                                                                                       ' This goes through the dispatcher the same way as
                                                                                       ' opening does, with clients notified of the close.
                                                                                       Return MyApp.CloseStationAsync(stationId, NotifyClients:=True)
                                                                                   End Function)
                            Debug.ExitMethod("result: " & result2.ToString)
                            ' True maps to Done and False to Information, matching how Open
                            ' reports its outcome.
                            Return New MyriadPlayoutCore6.Commands.PerformResult(If(result2, MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done, MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information))

                        ' StationName reads straight from the database, so it works for stations
                        ' that are not currently open. Caching is disabled so the name is read
                        ' fresh.
                        Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.StationName
                            ' #10595 return station name
                            Dim station As MyriadDatabaseCore6.StationInfo = Await My.Application.MyriadDatabase.ReadStationInfoAsync(stationId, DisableCaching:=True).ConfigureAwait(False)
                            ' A null StationInfo means the database has no such id; this returns
                            ' NotAllowed rather than NotEnoughParameters.
                            If station Is Nothing Then
                                Debug.ExitMethod("failed, unknown stationId")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotAllowed, MyriadPlayoutCore6.My.Resources.CommandResources.StationInvalidStationIdText)
                            End If

                            Dim stationName As String = station.StationName
                            Debug.ExitMethod("Returning " & stationName)
                            ' The name travels in the value slot with an empty message, the same
                            ' as StationID's id.
                            Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done, "", stationName)

                        ' Both On Air Controller verbs share one lookup and differ only in which
                        ' field they return.
                        Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.OnAirControllerLocationId, MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.OnAirControllerLocationName
                            ' see if On Air Controller exists for this stationId
                            Dim onAirController As MyriadDatabaseCore6.OnAirControl.OnAirControllerInformation = My.Application.MyriadDatabase.ReadOnAirController(stationId, True)
                            ' With no controller record for the id, both verbs return NotAllowed
                            ' with the invalid-station message.
                            If onAirController Is Nothing Then
                                Debug.ExitMethod("failed, unknown stationId")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotAllowed,
                                                                                     MyriadPlayoutCore6.My.Resources.CommandResources.StationInvalidStationIdText)
                            End If

                            ' return value
                            Select Case cmd
                                Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.OnAirControllerLocationId
                                    ' The numeric location id is turned into a string with
                                    ' ModGeneral.ToInvariantString before it is returned as the
                                    ' value.
                                    Dim typeId As String = ModGeneral.ToInvariantString(onAirController.OnAirControllerLocationId)
                                    Debug.ExitMethod("Returning " & typeId)
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done, "", typeId)

                                Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.OnAirControllerLocationName
                                    ' The location name is taken from LocationNetworkName and
                                    ' returned without conversion.
                                    Dim typeName As String = onAirController.LocationNetworkName
                                    Debug.ExitMethod("Returning " & typeName)
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done, "", typeName)

                                Case Else
                                    Debug.ExitMethod("failed, unknown verb")
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.InvalidVerb,
                                                                                         String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
                            End Select

                        ' The single-encoder verbs need two parameters: the station id first, then
                        ' the encoder number.
                        Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.StartEncoder, MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.StopEncoder
                            ' start local Internet Encoder Group
                            If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                                Debug.ExitMethod("failed, no parameters")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NotEnoughParameters,
                                                                                     MyriadPlayoutCore6.My.Resources.CommandResources.NoParametersStationidEncodernumberText)
                            End If

                            ' verify station is open
                            Dim activeStation As ActiveStationInfo = Nothing
                            ' The station must be open, because encoder connections hang off its
                            ' ActiveStationInfo rather than the database.
                            If Not MyApp.ActiveStations.TryGetValue(stationId, activeStation) Then
                                Debug.ExitMethod("station is not open")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                                                                     MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
                            End If

                            ' Val reads the leading numeric part of the text and CInt rounds it.
                            ' For example, "3" gives 3, "2.6" gives 3, and non-numeric text gives
                            ' 0, which matches only an encoder whose ConnectionNumber is 0.
                            Dim encoderNumber As Integer = CInt(Val(parametersArray(1)))

                            ' if not on air controller
                            With activeStation
                                ' Only a station that holds On Air Control may start or stop
                                ' encoders; a missing OnAir object is treated the same as not
                                ' being the controller.
                                If .OnAir Is Nothing OrElse Not .OnAir.IsController Then
                                    Debug.ExitMethod("does not have On Air Control")
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                                                                  MyriadPlayoutCore6.My.Resources.CommandResources.StationNotOnAirControllerText)
                                End If

                                ' The encoder is matched on Settings.ConnectionNumber. If several
                                ' share the number, FirstOrDefault takes the first; if none match,
                                ' it yields Nothing.
                                Dim connection As BREncoder1ServiceConnection = .Encoders.Where(Function(connection1)
                                                                                                                           Return connection1.Settings.ConnectionNumber = encoderNumber
                                                                                                                       End Function).FirstOrDefault
                                If connection Is Nothing Then
                                    Debug.ExitMethod($"encoder {encoderNumber} not found")
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                                                                  String.Format(Localisation.My.Resources.InternetResources.Encoder0WasNotFoundText, encoderNumber))
                                End If

                                ' The encoder's own settings must allow start/stop control;
                                ' otherwise this returns Information naming the encoder number.
                                If Not connection.EncoderSettings.AllowEncoderControl Then
                                    Debug.ExitMethod($"encoder {encoderNumber} AllowEncoderControl=false")
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                     String.Format(Localisation.My.Resources.InternetResources.Encoder0NotConfiguredToAllowStartStopControlText, encoderNumber))
                                End If

                                ' Without a selected connection proxy there is nothing to send the
                                ' start or stop command through, so this check guards the Execute
                                ' calls below.
                                If connection.SelectedEncoderConnectionProxy Is Nothing Then
                                    Debug.ExitMethod($"encoder {encoderNumber} is not connected")
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                                                                  String.Format(Localisation.My.Resources.InternetResources.NotConnectedToEncoder0Text, encoderNumber))
                                End If

                                ' Any exception from the start or stop command becomes an
                                ' Information result carrying the exception message, so the caller
                                ' is never thrown at.
                                Try
                                    ' start encoding
                                    If cmd = MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.StartEncoder Then
                                        ' The proxy was checked for Nothing just above, so this
                                        ' Execute runs for any encoder that reached this point.
                                        connection.SelectedEncoderConnectionProxy?.StartEncoderCommand.Execute()

                                    Else
                                        connection.SelectedEncoderConnectionProxy?.StopEncoderCommand.Execute()
                                    End If

                                    Debug.ExitMethod("result: Success")
                                    ' Done is returned once Execute returns without throwing.
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done)

                                Catch exMessage As Exception
                                    Debug.ExitMethod("failed, exception: " & exMessage.Message)
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                                                                         exMessage.Message)
                                End Try
                            End With

                        ' The group verbs need no encoder number and act on every encoder of the
                        ' station that qualifies.
                        Case MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.StartEncoderGroup, MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.StopEncoderGroup
                            ' start any/all local Internet Encoder Groups
                            ' verify station is open
                            Dim activeStation As ActiveStationInfo = Nothing
                            ' As with the single-encoder verbs, the station must be in
                            ' ActiveStations.
                            If Not MyApp.ActiveStations.TryGetValue(stationId, activeStation) Then
                                Debug.ExitMethod("station is not open")
                                Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                                                                     MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
                            End If

                            ' if on air controller
                            With activeStation
                                ' The On Air Control rule is the same as for single encoders and
                                ' is applied once, before the loop.
                                If .OnAir Is Nothing OrElse Not .OnAir.IsController Then
                                    Debug.ExitMethod("does not have On Air Control")
                                    Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Information,
                                                                                  MyriadPlayoutCore6.My.Resources.CommandResources.StationNotOnAirControllerText)
                                End If

                                ' start encoding
                                Dim retResult As New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Done)
                                ' retResult starts as Done and its ResultEnum is never changed in
                                ' the loop, so a group command reports Done even when some
                                ' encoders fail.
                                For Each connection As BREncoder1ServiceConnection In .Encoders
                                    ' Encoders that are null, have no selected proxy, or don't
                                    ' allow control are skipped without any message.
                                    If connection?.SelectedEncoderConnectionProxy IsNot Nothing AndAlso
                                                connection.EncoderSettings.AllowEncoderControl Then
                                        ' Each encoder has its own Try, so one failing encoder
                                        ' does not stop the rest from being started or stopped.
                                        Try
                                            If cmd = MyriadPlayoutCore6.Commands.ProcessorBase.StationCommandTypeEnum.StartEncoderGroup Then
                                                connection.SelectedEncoderConnectionProxy?.StartEncoderCommand.Execute()

                                            Else
                                                connection.SelectedEncoderConnectionProxy?.StopEncoderCommand.Execute()
                                            End If

                                        Catch ex As Exception
                                            ' Each failure appends one formatted line to
                                            ' ResultMessage. For example, if encoders 1 and 3 both
                                            ' throw, the message holds both formatted texts one
                                            ' after the other, while the result stays Done. The
                                            ' same failure text is used for both start and stop.
                                            retResult.ResultMessage &= String.Format(Localisation.My.Resources.GeneralResources.FailedToStartEncoder0ExMessageText, connection.Settings.ConnectionNumber)
                                        End Try
                                    End If
                                Next

                                Debug.ExitMethod()
                                ' The returned message is empty only when every qualifying encoder
                                ' ran without an exception.
                                Return retResult
                            End With

                        ' Any verb that needs a station id but has no branch above ends here with
                        ' InvalidVerb, and the message quotes the verb as it was received.
                        Case Else
                            Debug.ExitMethod("failed, unknown command")
                            Return New MyriadPlayoutCore6.Commands.PerformResult(MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.InvalidVerb,
                                                                                 String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
                    End Select
            End Select
        End Function

#End Region

    End Class

End Namespace

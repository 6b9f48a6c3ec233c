' Exposes a Web API controller that reads and edits a station's playout log over HTTP. Every
' action first bumps a per-action "RESTCount" counter on one static instance. Most actions then
' map a station id of -1 to the first active station, fetch that station's shared playout log and
' check their inputs. Failures come back as result objects carrying an error text instead of
' exceptions. Inserts work out a free sequence before or after a reference item, build a log item
' from a media id, give it that sequence and write it.
Imports System.Net.Http
Imports System.Threading
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayout6.Connections


Namespace Connections.Api

    ''' <summary>
    ''' Action methods take their route parameters as plain integers. Read actions need only read
    ''' permission; the insert and chain-type actions demand write permission.
    ''' </summary>
    Public Class LogController
        Inherits ApiController


        ''' <summary>
        ''' Only the shared instance fills this field. Per-request instances leave it Nothing, which
        ''' is why every action reaches it through SharedInstance.
        ''' </summary>
        Friend SharedMetrics As ObjectWatcher
        'shared singleton instance, used for counters that should not be made into separate object instances
        Private Shared ReadOnly SharedInstance As New LogController(True)

        ''' <summary>
        ''' Used for ordinary request handling. It leaves SharedMetrics unset, so counters are never
        ''' split across separate controller objects.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passing True builds the watcher that holds the counters. Passing False gives an instance
        ''' without metrics, the same as the parameterless constructor.
        ''' </summary>
        Public Sub New(isSharedInstance As Boolean)
            If isSharedInstance Then SharedMetrics = New ObjectWatcher(Me, True, True)
        End Sub


        ''' <summary>
        ''' reads the log items of a station between the start and end hour sequence
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="startSequenceBase"></param>
        ''' <param name="endSequenceBase"></param>
        ''' <returns></returns>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Function ReadItems(
            stationId As Integer,
            startSequenceBase As Integer,
            endSequenceBase As Integer,
            additionalInfo As LogItemAdditionalInfoEnum
            ) As ObjectResult(Of LogItems)

            Debug.EnterMethodTrace()

            ' Counts the call before any validation, so rejected requests are counted too.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadItems")

            ' Hour sequence bases must be positive. Zero or a negative start is rejected at once.
            If startSequenceBase <= 0 Then
                Debug.ExitMethodTrace("No start sequence")
                Return New ObjectResult(Of LogItems)(Nothing, InvalidStartsequencebaseText)
            End If

            ' An end of 0 means "just the start hour". For example, start 5 and end 0 reads hour 5
            ' alone.
            If endSequenceBase = 0 Then endSequenceBase = startSequenceBase

            ' A negative end is not replaced above, so with a positive start it always fails here.
            If startSequenceBase > endSequenceBase Then
                Debug.ExitMethodTrace("start was greater than the end")
                Return New ObjectResult(Of LogItems)(Nothing, StartsequencebaseGreaterThanEndsequencebaseText)
            End If


            ' -1 is a shortcut for the first active station. Any other value is used as given, and
            ' an unknown id surfaces as a missing log below.
            If stationId = -1 Then stationId = My.Application.GetFirstActiveStationId

            Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
            If log Is Nothing Then
                Debug.ExitMethodTrace("Station/Log not found")
                Return New ObjectResult(Of LogItems)(Nothing, StationLogNotFoundText)
            End If

            ' The range runs from index 0 of the start hour to the last index of the end hour.
            ' Both hours are therefore read in full. Start 5 and end 7 covers all of hours 5, 6
            ' and 7.
            Dim LogItems As LogItems = log.ReadItems(New LogItemSequence(startSequenceBase, 0), New LogItemSequence(endSequenceBase, MyriadLog.SequenceLastHourIndex), additionalInfo, Nothing, False)


            ' When the log returns no collection, the response is Nothing rather than a result
            ' object with an error text.
            If LogItems Is Nothing Then
                Debug.ExitMethodTrace("result: no items found")
                Return Nothing
            End If

            Debug.ExitMethodTrace($"result: number items:{LogItems.Count.ToString}")
            Return New ObjectResult(Of LogItems)(LogItems)

        End Function


        ''' <summary>
        ''' creates a new mediaItem at the requested position in the log
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="logHourSequence"></param>
        ''' <param name="positionIndex"></param>
        ''' <returns></returns>
        <HttpPut>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Function InsertMediaItem(stationId As Integer, logHourSequence As Integer, positionIndex As Integer, mediaId As Integer) As BooleanResult

            Debug.EnterMethodTrace($"stationId: {stationId}, logReference: {logHourSequence.ToString}, positionIndex: {positionIndex.ToString}, mediaId: {mediaId}")

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "InsertMediaItem")

            ' Only the hour sequence is range-checked here. positionIndex and mediaId are left for
            ' the log lookups below to reject.
            If logHourSequence <= 0 Then
                Debug.ExitMethodTrace("Invalid logHourSequence")
                Return New BooleanResult(False, InvalidLoghoursequenceText)
            End If

            If stationId = -1 Then stationId = My.Application.GetFirstActiveStationId

            Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
            If log Is Nothing Then
                Debug.ExitMethodTrace("Station/Log not found")
                Return New BooleanResult(False, StationLogNotFoundText)
            End If

            Dim localLog = log
            ' Confirms the hour exists before resolving a position inside it. A bad hour then
            ' reports HourNotFoundText instead of a missing insert location.
            Dim hour = localLog.ReadHourStartItem(logHourSequence, True)
            If hour Is Nothing Then
                Debug.ExitMethodTrace("hour not found")
                Return New BooleanResult(False, HourNotFoundText)
            End If

            ' Resolves positionIndex as an offset counted within the given hour. A Reference of 0
            ' means no item sits at that offset.
            Dim locationSequence = localLog.ReadItemSequenceByOffset(logHourSequence, 0, positionIndex, True)
            If locationSequence.Reference = 0 Then
                Debug.ExitMethodTrace("Insert location not found")
                Return New BooleanResult(False, InsertLocationNotFoundText)
            End If

            ' Asks for a free sequence just before the item found, so the new item lands in front
            ' of it.
            Dim insertPosition = localLog.GetInsertSequenceBefore(locationSequence, False, True)

            ' A usable sequence needs both a positive base and a positive index. If either is zero
            ' or less, no slot could be made.
            If insertPosition.SequenceBase <= 0 Or insertPosition.SequenceIndex <= 0 Then
                Debug.ExitMethodTrace("insert position could not be created")
                Return New BooleanResult(False, InsertPositionCouldNotBeCreatedText)
            End If

            Dim logItem = localLog.GetNewLogItemFromMediaId(mediaId)
            If logItem Is Nothing Then
                Debug.ExitMethodTrace("log item could not be created for mediaId")
                Return New BooleanResult(False, LogItemCouldNotBeCreatedForMediaidText)
            End If
            ' The item takes the computed sequence before it is written, so the write uses the
            ' position found above.
            logItem.ItemSequence = insertPosition

            Dim success = localLog.WriteNewItem(logItem, True)

            Debug.ExitMethodTrace($"result: {success.ToString}")
            Return New BooleanResult(success)

        End Function


        ''' <summary>
        ''' inserts the media item after the current main item of the active player
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="mediaId"></param>
        ''' <returns></returns>
        <HttpPut>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function InsertMediaItemNext(stationId As Integer, mediaId As Integer) As BooleanResult

            Debug.EnterMethodTrace($"stationId: {stationId},  mediaId: {mediaId}")

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "InsertMediaItemNext")

            ' Looks the station up through the command processor by its id as text. Unlike the
            ' other actions, -1 gets no special mapping here.
            Dim station As ActiveStationInfo = GaldeLio.MyriadPlayout6.Commands.Processor.GetActiveStation(CStr(stationId))
            If station Is Nothing Then
                Debug.ExitMethodTrace(DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            End If

            ' Inserting "next" relies on the station's QAE state, so a station without a QAE
            ' cannot take this request.
            If station.Qae Is Nothing Then
                Debug.ExitMethodTrace(NoQaeText)
                Return New BooleanResult(False, StationDoesNotHaveQaeText)
            End If

            With station
                ' The QAE must be running. In standby there is no current main item to insert
                ' after.
                If Not .Qae.QaeState.IsRunning Then
                    Debug.ExitMethodTrace("QAE is not running")
                    Return New BooleanResult(False, QaeInStandbyModeText)
                End If

                With .Qae.QaeState
                    ' A running QAE may not have picked a main item yet. A Reference of 0 or less
                    ' means none is set.
                    If .MainItemSequence.Reference <= 0 Then
                        Debug.ExitMethodTrace("QAE is running, but has no main item yet")
                        Return New BooleanResult(False, QaeRunningHasNoMainItemYetText)
                    End If

                    'get insert position
                    Dim insertPosition = station.MyriadLog.GetInsertSequenceAfter(.MainItemSequence, False, True)
                    ' The same positivity rule as in InsertMediaItem decides whether a slot was
                    ' found after the main item.
                    If insertPosition.SequenceBase <= 0 Or insertPosition.SequenceIndex <= 0 Then
                        Debug.ExitMethodTrace("insert position could not be created")
                        Return New BooleanResult(False, InsertPositionCouldNotBeCreatedText)
                    End If

                    'create item
                    Dim logItem = station.MyriadLog.GetNewLogItemFromMediaId(mediaId)
                    If logItem Is Nothing Then
                        Debug.ExitMethodTrace("log item could not be created for mediaId")
                        Return New BooleanResult(False, LogItemCouldNotBeCreatedForMediaidText)
                    End If
                    logItem.ItemSequence = insertPosition

                    ' Writes through the station's own MyriadLog rather than the shared playout
                    ' log fetched from the database.
                    Dim success = station.MyriadLog.WriteNewItem(logItem, True)

                    Debug.ExitMethodTrace($"result: {success.ToString}")
                    Return New BooleanResult(success)

                End With
            End With
        End Function


        ''' <summary>
        ''' sets the chainType of the logItem
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="logReference"></param>
        ''' <param name="chainType"></param>
        ''' <returns></returns>
        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Async Function SetItemChainType(stationId As Integer, logReference As Integer, chainType As LogItemChainTypeEnum) As Task(Of BooleanResult)

            Debug.EnterMethodTrace($"stationId: {stationId}, logReference: {logReference.ToString}, chainType: {chainType.ToString}")

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemChainType")

            If stationId = -1 Then stationId = My.Application.GetFirstActiveStationId

            Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
            If log Is Nothing Then
                Debug.ExitMethodTrace("Station/Log not found")
                Return New BooleanResult(False, StationLogNotFoundText)
            End If

            With log
                ' Turns the single log reference into the item's full sequence. A SequenceBase of
                ' 0 means the reference matched no item.
                Dim item = .ReadItemSequence(logReference)
                If item.SequenceBase = 0 Then
                    Debug.ExitMethodTrace("item not found")
                    Return New BooleanResult(False, DatabaseResources.ItemNotFoundText)
                End If

                ' The change is awaited, and its outcome becomes the response.
                Dim ok = Await .SetItemChainTypeAsync(item, chainType, True)
                Debug.ExitMethodTrace($"result: {ok.ToString}")
                Return New BooleanResult(ok)

            End With
        End Function


        ''' <summary>
        ''' returns log items for display info
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="startSequenceBase"></param>
        ''' <param name="endSequenceBase"></param>
        ''' <returns></returns>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Async Function ReadDisplayItems(stationId As Integer, startSequenceBase As Integer, endSequenceBase As Integer) As Task(Of ObjectResult(Of LogItems))

            Debug.EnterMethodTrace

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadDisplayItems")

            ' These checks match ReadItems: the start must be positive, an end of 0 means the
            ' start hour, and a start after the end is rejected.
            If startSequenceBase <= 0 Then
                Debug.ExitMethodTrace("No start sequence")
                Return New ObjectResult(Of LogItems)(Nothing, InvalidStartsequencebaseText)
            End If

            If endSequenceBase = 0 Then endSequenceBase = startSequenceBase

            If startSequenceBase > endSequenceBase Then
                Debug.ExitMethodTrace("start was greater than the end")
                Return New ObjectResult(Of LogItems)(Nothing, StartsequencebaseGreaterThanEndsequencebaseText)
            End If


            If stationId = -1 Then stationId = My.Application.GetFirstActiveStationId

            Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
            If log Is Nothing Then
                Debug.ExitMethodTrace("Station/Log not found")
                Return New ObjectResult(Of LogItems)(Nothing, StationLogNotFoundText)
            End If

            ' Reads display items for the hour range with no extra display info requested. It
            ' cannot be cancelled, because it passes CancellationToken.None.
            Dim LogItems As List(Of LogItem) = Await log.ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, False, ReadDisplayItemsInfoEnum.None, CancellationToken.None, True)

            ' As in ReadItems, a missing list yields a Nothing response instead of an error
            ' result.
            If LogItems Is Nothing Then
                Debug.ExitMethodTrace("result: no items found")
                Return Nothing
            End If

            Debug.ExitMethodTrace($"result: number items:{LogItems.Count.ToString}")
            ' Wraps the plain list in a LogItems collection, so callers get the same result type
            ' as ReadItems.
            Return New ObjectResult(Of LogItems)(New LogItems(LogItems))

        End Function

    End Class

End Namespace

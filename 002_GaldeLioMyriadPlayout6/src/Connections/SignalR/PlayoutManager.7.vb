' Handles remote playout requests by checking a chain of preconditions and then passing the call
' to the selected station's log or QAE. Every method tests, in the same order, authentication, an
' open database on My.Application, the station returned by GetSelectedStation, and then that
' station's log or QAE. The first test that fails returns a failed result carrying a resource
' message. Only when all tests pass does the method await the matching asynchronous call and wrap
' its outcome in a BooleanResult or ObjectResult.
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Common
Imports GaldeLio.Common6.Players
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadCore6.Models
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Events
Imports GaldeLio.MyriadDatabaseCore6.ILog
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Player
Imports Newtonsoft.Json

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

    Public Async Function QaeCancelSmartTransfer() As Task(Of BooleanResult) Implements IPlayoutManager.QaeCancelSmartTransfer
        ' The metric is recorded before any check, so rejected calls are counted too. The read
        ' methods below record no metric.
        MetricsWatcher.TrackEvent("QaeCancelSmartTransfer")

        ' The checks are ordered from broadest to narrowest, so a caller sees the most basic
        ' problem first. For example, an unauthenticated caller gets the authentication message
        ' even when no database is open.
        If Not IsAuthenticated() Then
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
        End If

        Dim station As ActiveStationInfo = GetSelectedStation()

        If station Is Nothing Then
            Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
        End If

        Dim qae = station.Qae

        ' The null-conditional covers both a station without a QAE and a QAE whose QaeState is
        ' Nothing, and both give the same message. This keeps qae non-null for the call below.
        If qae?.QaeState Is Nothing Then
            Return New BooleanResult(False, PlayoutStringResources.NoQaeText)
        End If

        ' The Boolean from the QAE is passed through unchanged, with no message attached.
        Dim result As Boolean = Await qae.CancelSmartTransferAsync()

        Return New BooleanResult(result)
    End Function


    ''' <summary>
    ''' On any failed check the payload is Nothing and the message explains why, so callers must
    ''' test the result before reading its value.
    ''' </summary>
    Public Async Function LogReadDisplayItems(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ReadDisplayItemsResult)) Implements IPlayoutManager.LogReadDisplayItems
        If Not IsAuthenticated() Then
            Return New ObjectResult(Of ReadDisplayItemsResult)(Nothing, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            Return New ObjectResult(Of ReadDisplayItemsResult)(Nothing, DatabaseResources.NoDatabaseOpenText)
        End If

        Dim station As ActiveStationInfo = GetSelectedStation()

        If station Is Nothing Then
            Return New ObjectResult(Of ReadDisplayItemsResult)(Nothing, DatabaseResources.StationNotOpenText)
        End If

        Dim log = station.MyriadLog

        If log Is Nothing Then
            Return New ObjectResult(Of ReadDisplayItemsResult)(Nothing, PlayoutStringResources.NoLogOpenText)
        End If

        ' CancellationToken.None means a remote caller cannot stop the read once it has started.
        ' The sequence range is passed to the log exactly as received.
        Dim result As ReadDisplayItemsResult = Await log.ReadDisplayItemsAsync(startSequence, endSequence, CancellationToken.None, True)

        Return New ObjectResult(Of ReadDisplayItemsResult)(result)
    End Function


    ''' <summary>
    ''' Takes integer sequence bases instead of LogItemSequence values, and returns a LogItems
    ''' wrapper instead of a ReadDisplayItemsResult.
    ''' </summary>
    Public Async Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems)) Implements IPlayoutManager.LogReadDisplayItemsForHours
        If Not IsAuthenticated() Then
            Return New ObjectResult(Of LogItems)(Nothing, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            Return New ObjectResult(Of LogItems)(Nothing, DatabaseResources.NoDatabaseOpenText)
        End If

        Dim station As ActiveStationInfo = GetSelectedStation()

        If station Is Nothing Then
            Return New ObjectResult(Of LogItems)(Nothing, DatabaseResources.StationNotOpenText)
        End If

        Dim log = station.MyriadLog

        If log Is Nothing Then
            Return New ObjectResult(Of LogItems)(Nothing, PlayoutStringResources.NoLogOpenText)
        End If

        ' ReadDisplayItemsInfoEnum.None is passed as a fixed value, so the caller cannot choose
        ' it. The populateMissingSequences flag is forwarded as given.
        Dim result As List(Of LogItem) = Await log.ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, populateMissingSequences, ReadDisplayItemsInfoEnum.None, CancellationToken.None, True)

        ' The plain List from the log is wrapped in LogItems before it is placed in the result.
        Return New ObjectResult(Of LogItems)(New LogItems(result))
    End Function

    Public Async Function LogSetItemChainType(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.LogSetItemChainType
        MetricsWatcher.TrackEvent("LogSetItemChainType")

        If Not IsAuthenticated() Then
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
        End If

        Dim station As ActiveStationInfo = GetSelectedStation()

        If station Is Nothing Then
            Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
        End If

        Dim log = station.MyriadLog

        If log Is Nothing Then
            Return New BooleanResult(False, PlayoutStringResources.NoLogOpenText)
        End If

        ' The chain type is changed on the item identified by its sequence. The result is false
        ' only when the log call reports false.
        Dim result As Boolean = Await log.SetItemChainTypeAsync(itemSequence, newChainType, True)

        Return New BooleanResult(result)
    End Function

    Public Async Function LogDeleteLogItem(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.LogDeleteLogItem
        ' The event is recorded under the name LogDeleteLogItemAsync, not the method name, so
        ' metric queries must use that name.
        MetricsWatcher.TrackEvent("LogDeleteLogItemAsync")

        If Not IsAuthenticated() Then
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
        End If

        Dim station As ActiveStationInfo = GetSelectedStation()

        If station Is Nothing Then
            Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
        End If

        Dim log = station.MyriadLog

        If log Is Nothing Then
            Return New BooleanResult(False, PlayoutStringResources.NoLogOpenText)
        End If

        ' The reference and softDelete are passed to the DeleteLogItemParams constructor, while
        ' the voice-link flag is set through the initializer. The delete therefore depends on all
        ' three caller inputs.
        Dim result As Boolean = Await log.DeleteItemAsync(New DeleteLogItemParams(reference, softDelete) With {.DeleteVoiceLinkMediaItem = deleteVoiceLink}, True)

        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Uses the same precondition chain as the delete method and identifies the item by the same
    ''' integer reference.
    ''' </summary>
    Public Async Function LogRestoreLogItem(reference As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.LogRestoreLogItem
        MetricsWatcher.TrackEvent("LogRestoreLogItemAsync")

        If Not IsAuthenticated() Then
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
        End If

        Dim station As ActiveStationInfo = GetSelectedStation()

        If station Is Nothing Then
            Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
        End If

        Dim log = station.MyriadLog

        If log Is Nothing Then
            Return New BooleanResult(False, PlayoutStringResources.NoLogOpenText)
        End If

        ' The log's Boolean outcome is returned as it is, with no extra message when it is false.
        Dim result As Boolean = Await log.RestoreItemAsync(reference, True)

        Return New BooleanResult(result)
    End Function
End Class
End Namespace

' Exposes four playout operations that remote clients call through this hub: cueing a favourite
' split group, quick-playing or quick-cueing a media item, and registering the calling connection
' as split controller. Each method checks authentication and the application state it depends on
' in a fixed order, and returns a failed result carrying a resource message at the first gap
' instead of throwing. Quick play and quick cue fill in the caller's params with the media item
' and this connection's media engine before handing them to the application. Controller
' registration serialises on the split manager's semaphore so concurrent registrations cannot
' interleave.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Controllers
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports NetSparkle

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits GaldeLio.MyriadMediaEngineCore6.Connections.SignalR.EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager


    ''' <summary>
    ''' do a favourite cue
    ''' </summary>
    ''' <param name="groupId"></param>
    ''' <param name="playMode"></param>
    ''' <returns></returns>
    Public Async Function FavouritesCueSplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesCueSplitGroup

#If DEBUG Then
        ' Under DEBUG only, the group-select mode logs at Verbose and every other mode logs at
        ' Info; playMode has no other effect in this method.
        Select Case playMode
            Case FavouritesPreferences.PlayModeEnum.handleGroupSelect
                DebugMessage(TraceLevel.Verbose, , NameOf(FavouritesCueSplitGroup))
            Case Else
                DebugMessage(TraceLevel.Info, , NameOf(FavouritesCueSplitGroup))
        End Select
#End If
        ' The metrics event is sent before the authentication check, so rejected calls are counted
        ' too, with groupId recorded as a string.
        MetricsWatcher.TrackEvent("FavouritesCueSplitGroupItem", Metrics.GetPropertiesFromPairsArray("groupId", CStr(groupId)), Nothing)

        If Not IsAuthenticated() Then
            DebugMessage(TraceLevel.Info, My.Resources.GeneralResources.NotAuthenticatedText, NameOf(FavouritesCueSplitGroup))
            Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        ' The checks run in order: the favourites model, then its NetworkSets, then its split
        ' manager connection. The first one that is Nothing decides the failure message returned.
        If My.Application.Favourites Is Nothing Then
            DebugMessage(TraceLevel.Info, "no Favourites model", NameOf(FavouritesCueSplitGroup))
            Return New BooleanResult(False, My.Resources.FavouritesResources.NoFavouritesText)
        End If

        Dim favourites As FavouritesModel = My.Application.Favourites

        If favourites.NetworkSets Is Nothing Then
            DebugMessage(TraceLevel.Info, "no Favourites Split Groups", NameOf(FavouritesCueSplitGroup))
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoFavouritesSplitGroupsText)
        End If

        If favourites.SplitManagerConnection Is Nothing Then
            DebugMessage(TraceLevel.Info, "Not connected to a Split Manager", NameOf(FavouritesCueSplitGroup))
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotConnectedToSplitManagerText)
        End If

        ' Only groupId and the current UTC time come from this call; the two -1 arguments and the
        ' action type are fixed for every favourite cue.
        Dim eArg As New SplitGroupActionEventArgs(-1, SplitActionEventArgsBase.ActionTypeEnum.cueGroupIntoEmptyOpenema, groupId, -1, DateTime.UtcNow)
        ' A False reply becomes a failed result with FailedToCueText, but an exception thrown by
        ' CueSplitGroupAsync is not caught here and reaches the caller.
        Dim result As Boolean = Await favourites.SplitManagerConnection.CueSplitGroupAsync(eArg)

        If Not result Then
            DebugMessage(TraceLevel.Info, "failed to cue", NameOf(FavouritesCueSplitGroup))
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.FailedToCueText)
        End If

        DebugMessage(TraceLevel.Info, "cued", NameOf(FavouritesCueSplitGroup))

        Return BooleanResult.TrueResult()


    End Function


    ''' <summary>
    ''' Returns the id produced by the application on success; every early failure returns 0
    ''' together with a message.
    ''' </summary>
    Public Async Function QuickPlayMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult) Implements IPlayoutManager.QuickPlayMediaItem
        MetricsWatcher.TrackEvent("QuickPlayMediaItemAsync")

        ' The params check comes before authentication, so a call with no params reports the
        ' missing params even when the connection is not authenticated.
        If params Is Nothing Then
            Return New IntegerResult(0, My.Resources.CommandResources.NoParamsSpecifiedErrorText)
        End If

        If Not IsAuthenticated() Then
            Return New IntegerResult(0, My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            Return New IntegerResult(0, My.Resources.DatabaseResources.NoDatabaseOpenText)
        End If

        With params
            ' A mediaId of 0 keeps whatever Item the caller already placed in params. Any other id
            ' replaces it with the database read, so an unknown id that reads as Nothing fails at
            ' the next check.
            If mediaId <> 0 Then
                .Item = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
            End If

            If .Item Is Nothing Then
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.NoMediaIdItemSpecifiedText)
            End If

            ' The media engine is attached to the shared params object, so the application call
            ' below receives both the item and this connection's engine.
            .MediaEngine = GetMyMediaEngine()
        End With

        Dim id As Integer = Await My.Application.QuickPlayMediaItemAsync(Me, params, True)
        Return New IntegerResult(id)

    End Function

    ''' <summary>
    ''' Follows the same validation and params preparation as QuickPlayMediaItem; only the final
    ''' application call differs.
    ''' </summary>
    Public Async Function QuickCueMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult) Implements IPlayoutManager.QuickCueMediaItem
        MetricsWatcher.TrackEvent("QuickCueMediaItemAsync")

        If params Is Nothing Then
            Return New IntegerResult(0, My.Resources.CommandResources.NoParamsSpecifiedErrorText)
        End If

        If Not IsAuthenticated() Then
            Return New IntegerResult(0, My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            Return New IntegerResult(0, My.Resources.DatabaseResources.NoDatabaseOpenText)
        End If

        With params
            If mediaId <> 0 Then
                .Item = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
            End If

            If .Item Is Nothing Then
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.NoMediaIdItemSpecifiedText)
            End If

            .MediaEngine = GetMyMediaEngine()
        End With

        Dim id As Integer = Await My.Application.QuickCueMediaItemAsync(Me, params, True)
        Return New IntegerResult(id)

    End Function

    Public Async Function SplitsRegisterAsController(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsRegisterAsController
#If DEBUG Then
        DebugMessage(TraceLevel.Info, , NameOf(SplitsRegisterAsController))
#End If

        If Not IsAuthenticated() Then
            DebugMessage(TraceLevel.Info, My.Resources.GeneralResources.NotAuthenticatedText, NameOf(SplitsRegisterAsController))
            Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then
            DebugMessage(TraceLevel.Info, "No database", NameOf(SplitsRegisterAsController))
            Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
        End If

        ' Registration needs an open database and a selected station, because the split manager is
        ' taken from that station.
        Dim station As ActiveStationInfo = GetSelectedStation()
        If station Is Nothing Then
            DebugMessage(TraceLevel.Info, My.Resources.DatabaseResources.StationNotOpenText, NameOf(SplitsRegisterAsController))
            Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
        End If

        ' TryCast gives Nothing both when the station has no split manager and when it has one of
        ' another type, so the check below rejects both cases with the same message.
        Dim splitsManager As Splits.SplitManager = TryCast(station.SplitManager, Splits.SplitManager)

        If Not TypeOf splitsManager Is Splits.SplitManager Then
            DebugMessage(TraceLevel.Info, "Not configured with a Split Manager", NameOf(SplitsRegisterAsController))
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotConfiguredWithSplitManagerText)
        End If


        ' Waits up to 10000 ms for the lock. On timeout the method returns before the Try block,
        ' so the Finally never releases a semaphore that was not acquired.
        If Not Await splitsManager.SplitControllerLockSemaphore.WaitAsync(10000) Then
            DebugMessage(TraceLevel.Info, "Failed to get SplitControllerLockSemaphore", NameOf(SplitsRegisterAsController))
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.FailedToRegisterAsSplitControllerTimeoutWaitingForLockText)
        End If

        ' If the registered controller already has this connection id, True is returned without
        ' replacing it or requesting a connection again. Repeat registrations from the same client
        ' therefore have no further effect.
        Try
            'is this connection already the registered controller?

            If splitsManager.SplitController IsNot Nothing AndAlso splitsManager.SplitController.RemoteConnectionId.Equals(Context.ConnectionId) Then
                Await Task.CompletedTask
                Return New BooleanResult(True)
            Else
                ' The new controller record pairs this connection id with the caller's info and
                ' replaces any controller registered by a different connection.
                Dim controllerInfo As New ISplitManager.ControllerInformation(Context.ConnectionId, info)

                splitsManager.SplitController = controllerInfo

                'I tried to to this under a lock within the ControllerInformation.RegisterAsController method, but it kills the app.
                'what i have now, will just have to do!
                splitsManager.RequestConnection(True)

            End If
            ' Only the replacement branch reaches this log line; the already-registered branch
            ' returned earlier.
            DebugMessage(TraceLevel.Info, "Success", NameOf(SplitsRegisterAsController))
            Return New BooleanResult(True)
        Catch ex As Exception
            ' An exception from assigning the controller or from RequestConnection is returned as
            ' a failed result carrying that exception, rather than propagating to the client.
            DebugMessage(TraceLevel.Info, "Failed " & ex.Message, NameOf(SplitsRegisterAsController))
            Return New BooleanResult(False, ex)
        Finally
            ' Runs on every path once the lock is held, including the early return for an
            ' already-registered connection, so the next registration is never left waiting.
            splitsManager.SplitControllerLockSemaphore.Release()
        End Try
    End Function


End Class
End Namespace

' Serves two remote favourites-set requests on the playout manager's SignalR connection: reading a
' named set, and changing one slot of a set and then saving it. Both methods look in the shared
' My.Application.Favourites model for the list entry whose title matches. They then build a
' FavouritesSet for the selected station and fill it from that entry's file. Reading requires
' authentication. Writing first checks the title, records a metrics event, and then checks
' authentication and the edit permission for the set type. Failures usually come back as an
' ObjectResult or BooleanResult that carries a message, but some read paths return Nothing
' instead.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports General = GaldeLio.MyriadPlayout6.My.Resources.GeneralResources

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits MyriadMediaEngineCore6.Connections.SignalR.EngineManagerBase(Of MyriadPlayoutCore6.Connections.SignalR.IPlayoutManagerCallback)
    Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager

    ''' <summary>
    ''' Read the specified Favourites Set
    ''' </summary>
    Public Async Function FavouritesReadSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet)) Implements IPlayoutManager.FavouritesReadSet
        Const DebugName As String = NameOf(FavouritesReadSet)
        ___BRDebug.EnterMethod2(DebugMode.Connections, "", DebugName)

        'check authorisation
        If Not IsAuthenticated() Then
            Await Task.CompletedTask 'make function Async
            ___BRDebug.ExitMethod2(DebugMode.Connections, General.NotAuthenticatedText, DebugName)
            Return New ObjectResult(Of FavouritesSet)(Nothing, General.NotAuthenticatedText)
        Else
            'check the favourites model is there
            If My.Application.Favourites Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Connections, "no Favourites model", DebugName)
                Return New ObjectResult(Of FavouritesSet)(Nothing, MyriadDatabaseCore6.My.Resources.FavouritesResources.NoFavouritesFoundText)
            End If

            Dim favourites As FavouritesModel = My.Application.Favourites

            Dim setsListItem As FavouritesSetListItem
            ' Each branch takes the first list entry whose Title equals the requested title, so
            ' when titles repeat the earlier entry wins.
            Select Case setsType
                Case DbCoreShared.FavouritesTypeEnum.PersonalSet
                    setsListItem = favourites.PersonalSets.Items.FirstOrDefault(Function(listItem) listItem.Title = title)

                Case DbCoreShared.FavouritesTypeEnum.SharedSet
                    setsListItem = favourites.SharedSets.Items.FirstOrDefault(Function(listItem) listItem.Title = title)

                Case DbCoreShared.FavouritesTypeEnum.NetworkSets
                    ' Returns Nothing rather than an ObjectResult, so callers must handle a
                    ' Nothing response as well as a failed result.
                    If favourites.NetworkSets Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.Connections, "No Network Sets", DebugName)
                        Return Nothing
                    End If

                    setsListItem = favourites.NetworkSets.Items.FirstOrDefault(Function(listItem) listItem.Title = title)

                    ' When no network set matches, control leaves the Select with setsListItem
                    ' still Nothing, and the check after the Select returns Nothing.
                    If setsListItem IsNot Nothing Then
                        'there is no file to return - instead we will remake the requested set,
                        'populating it with the current items from the Network Set.
                        ' A Network Set has no file, so the set is rebuilt in memory with no
                        ' database, and a negative selected station id becomes 0.
                        Dim response As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.NetworkSets, Nothing, Max(GetSelectedStationId(), 0), 0) With {
                            .Title = title
                        }

                        ' Every slot first gets a reference built from the set's own reference, in
                        ' blocks of 20 with 1-based slots: for a set reference of 3, slot 1 gets
                        ' (3-1)*20+1 = 41 and slot 5 gets 45.
                        For i As Integer = 1 To response.FavouritesList.Count
                            response.FavouritesList(i - 1).ItemReference = (setsListItem.ItemReference - 1) * 20 + i
                        Next

                        ' Static items then overwrite the media item and reference of the slot
                        ' they name; FavouriteIndex is 1-based, so index 4 writes list position 3,
                        ' and indexes of 0 or below are skipped.
                        For Each item In setsListItem.StaticItems
                            If item.FavouriteIndex > 0 Then
                                With response.FavouritesList(item.FavouriteIndex - 1)
                                    .MediaItem = item.MediaItem
                                    .ItemReference = item.ItemReference
                                End With
                            End If
                        Next

                        ___BRDebug.ExitMethod2(DebugMode.Connections, "Returning Network Set", DebugName)
                        Return New ObjectResult(Of FavouritesSet)(response)
                    End If

                Case Else
                    ___BRDebug.ExitMethod2(DebugMode.Connections, "Unknown Set Type", DebugName)
                    ' Unknown set types also return Nothing, not a result carrying a message.
                    Return Nothing
            End Select

            ' Reached for personal and shared sets, and for network sets whose title was not
            ' found; an unmatched title returns Nothing without an exit trace.
            If setsListItem Is Nothing Then Return Nothing

            'return the set named
            Dim set1 As New FavouritesSet(setsType, My.Application.MyriadDatabase, Max(GetSelectedStationId(), 0))
            ' Personal and shared sets are loaded from the file named in their list entry.
            Dim loadResult As BooleanResult = Await set1.LoadFromFileAsync(setsListItem.Filename)
            ' The null-conditional makes a Nothing load result compare as Nothing, which If treats
            ' as not true, so only an explicit False is reported as a load failure; otherwise the
            ' loaded set is returned.
            If loadResult?.Result = False Then
                ___BRDebug.ExitMethod2(DebugMode.Connections, $"Favourites Set '{title}' could not be loaded", DebugName)
                Return New ObjectResult(Of FavouritesSet)(Nothing, String.Format(MyriadDatabaseCore6.My.Resources.FavouritesResources.FavouritesSetValueNotFoundErrorText, title))
            End If
            ___BRDebug.ExitMethod2(DebugMode.Connections, "Returning  Sets", DebugName)
            Return New ObjectResult(Of FavouritesSet)(set1)
        End If
    End Function

    ''' <summary>
    ''' Sets an item within a Favourites Set to a Media Item, and saves the set
    ''' </summary>
    ''' <param name="title">The title of the set to modify</param>
    Public Async Function FavouritesSetItem(setType As DbCoreShared.FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesSetItem
        Const debugName As String = NameOf(FavouritesSetItem)
        ___BRDebug.EnterMethod2(DebugMode.Connections, "", debugName)

        ' The title is checked before the metrics event and the authentication check, so a blank
        ' title is rejected even for unauthenticated callers and is never tracked.
        If String.IsNullOrWhiteSpace(title) Then
            Await Task.CompletedTask 'to force Async
            ___BRDebug.ExitMethod2(DebugMode.Connections, "No title specified", debugName)
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FavouritesSetTitleNotSpecifiedText)
        End If

        'track this event
        MetricsWatcher.TrackEvent(debugName, Metrics.GetPropertiesFromPairsArray("setType", CStr(CInt(setType)), "favouriteIndex", CStr(favouriteIndex), "mediaId", mediaId.ToString), Nothing)

        'check authorisation
        If Not IsAuthenticated() Then
            ' The event has already been tracked by this point, so rejected calls still appear in
            ' the metrics.
            ___BRDebug.ExitMethod2(DebugMode.Connections, General.NotAuthenticatedText, debugName)
            Return New BooleanResult(False, General.NotAuthenticatedText)
        End If

        'check the favourites model is there
        If My.Application.Favourites Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Connections, "no Favourites model", debugName)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.FavouritesResources.NoFavouritesText)
        End If

        Dim favourites As FavouritesModel = My.Application.Favourites

        'find the set title specified
        Dim setsListItem As FavouritesSetListItem
        Dim favouriteSet As FavouritesSet

        ' Only shared and personal sets can be edited, each behind its own permission flag on the
        ' favourites model. The flag is checked before the title lookup, so a caller without
        ' permission gets the permission message even for a title that does not exist.
        Select Case setType
            Case DbCoreShared.FavouritesTypeEnum.SharedSet
                If Not favourites.CanEditSharedSets Then
                    ___BRDebug.ExitMethod2(DebugMode.Connections, "not allowed to edit Shared Sets", debugName)
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditSharedSetsText)
                End If

                setsListItem = favourites.SharedSets.Items.FirstOrDefault(Function(listItem) listItem.Title = title)
                If setsListItem Is Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Connections, $"Shared Set '{title}' not found", debugName)
                    'invalid setName
                    Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SharedSetValueCouldNotBeFoundText, title))
                End If
            Case DbCoreShared.FavouritesTypeEnum.PersonalSet
                If Not favourites.CanEditPersonalSets Then
                    ___BRDebug.ExitMethod2(DebugMode.Connections, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditPersonalSetsText, debugName)
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditPersonalSetsText)
                End If

                setsListItem = favourites.PersonalSets.Items.FirstOrDefault(Function(listItem) listItem.Title = title)
                If setsListItem Is Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Connections, $"Personal Set '{title}' not found", debugName)
                    'invalid setName
                    Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PersonalSetValueCouldNotBeFoundText, title))
                End If
            Case Else
                'other set types cannot be modified by the user
                ___BRDebug.ExitMethod2(DebugMode.Connections, "not allowed", debugName)
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditThatSetTypeText)
        End Select

        'load the Set file.  Validate that the setsListItem has been found and that it has a filename assigned.
        If setsListItem Is Nothing OrElse String.IsNullOrWhiteSpace(setsListItem.Filename) Then
            ___BRDebug.ExitMethod2(DebugMode.Connections, $"Favourites Set '{title}' not found", debugName)
            Return New BooleanResult(False, String.Format(MyriadDatabaseCore6.My.Resources.FavouritesResources.FavouritesSetValueNotFoundErrorText, title))
        End If

        'reload the set initially saved
        favouriteSet = New FavouritesSet(setType, My.Application.MyriadDatabase, Max(GetSelectedStationId(), 0))
        ' sourceSet and favouriteSet refer to the same object, so the load, the change and the
        ' save all act on one set.
        Dim sourceSet As FavouritesSet = favouriteSet

        Dim result As BooleanResult = Await sourceSet.LoadFromFileAsync(setsListItem.Filename)
        ' As in the read method, a Nothing load result passes as success, while a False result is
        ' wrapped in a new BooleanResult and returned.
        If result?.Result = False Then
            ___BRDebug.ExitMethod2(DebugMode.Connections, $"Favourites Set '{title}' could not be loaded", debugName)
            Return New BooleanResult(result)
        End If

        ' A mediaId of zero or less passes Nothing to SetFavourite; otherwise the item is read for
        ' the selected station with no additional info. favouriteIndex is passed on unchanged and
        ' is not range-checked here.
        Dim mediaItemToSet As MyriadMediaEngineCore6.MediaItem = If(mediaId <= 0, Nothing, My.Application.MyriadDatabase.Media.ReadItem(mediaId, Max(GetSelectedStationId(), 0), MediaItemAdditionalInfoEnum.None, True, True))
        sourceSet.SetFavourite(favouriteIndex, mediaItemToSet)

        'save it
        Dim result2 = sourceSet.SaveToFile(sourceSet.Filename)
        ' The set is saved to the Filename it holds after loading, and the save result, which may
        ' be Nothing, is returned as it is.
        ___BRDebug.ExitMethod2(DebugMode.Connections, "result: " & If(result2 Is Nothing, Nothing, result2.ToString), debugName)
        Return result2
    End Function
End Class
End Namespace

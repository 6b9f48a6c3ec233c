' Exposes favourites commands on the playout manager: playing or cueing a single favourite item,
' and playing a split group through the split manager. Every command logs entry and exit, records
' a metrics event, then checks authentication and that a favourites model exists. Failures are
' returned as result objects carrying a localised message rather than thrown. The item commands
' find the favourite in the current set, or build an ad hoc favourite from the media database
' record, then hand it to the favourites model and return the reference of the player that took
' it. The split group command passes a play action to the favourites model's split manager
' connection and reports success as a Boolean.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

Namespace Connections.SignalR

Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

#Region " Favourites "

    '/// <summary>Actions the specified favourite item on the PlayoutEngine</summary>
    Public Async Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult) Implements IPlayoutManager.FavouritesPlayItem
        Const debugLevel As DebugMode = DebugMode.Verbose
        EnterMethod2(debugLevel)
        MetricsWatcher.TrackEvent("FavouritesPlayItem", Metrics.GetPropertiesFromPairsArray("favouriteIndex", favouriteIndex, "mediaId", mediaId.ToString))

        ' Authentication is checked before the favourites model is touched, so an unauthenticated
        ' caller gets a result with 0 and the message, never an exception from this method.
        If Not IsAuthenticated() Then
            ExitMethod2(debugLevel, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
            Return New IntegerResult(0, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        If My.Application.Favourites Is Nothing Then
            ExitMethod2(debugLevel, "no Favourites model")
            Return New IntegerResult(0, MyriadDatabaseCore6.My.Resources.FavouritesResources.NoFavouritesText)
        End If

        Dim favouritesModel = My.Application.Favourites
        Dim item As FavouriteItemViewModel = Nothing
        If favouritesModel.CurrentSet IsNot Nothing Then
            If favouriteIndex > 0 Then
                ' A positive index takes precedence, and mediaId is then only used as a
                ' cross-check below; when the index is 0 or less, a positive mediaId picks the
                ' first favourite holding that media.
                item = favouritesModel.CurrentSet.FavouritesList.FirstOrDefault(Function(x) x.FavouriteIndex = favouriteIndex)
            ElseIf mediaId > 0 Then
                item = favouritesModel.CurrentSet.FavouritesList.FirstOrDefault(Function(x) x.MediaId = mediaId)
            End If
            ' A found favourite is dropped if the caller also gave a different non-zero media id.
            ' For example, if slot 3 holds media 120 and the call passes index 3 with mediaId 450,
            ' the slot is ignored and media 450 is read from the database instead.
            If item IsNot Nothing AndAlso mediaId <> 0 AndAlso item.MediaId <> mediaId Then item = Nothing
        End If
        If item Is Nothing Then
            ' Reached when there is no current set, no match, or a mismatch. The media record is
            ' read by mediaId as passed, and a missing record ends the call with a not-found
            ' result.
            Dim mediaItem = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
            If mediaItem Is Nothing Then
                ExitMethod2(debugLevel, "mediaItem not found")
                Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaitemNotFoundText)
            End If
            ' The wrapper keeps the caller's favouriteIndex even though the media came from the
            ' database, not from that slot.
            item = New FavouriteItemViewModel(favouriteIndex, FavouritesTypeEnum.item, mediaItem)
        End If
        Dim player = Await favouritesModel.PlayFavouriteAsync(item, playMode, True)
        If player Is Nothing Then
            ExitMethod2(debugLevel, "failed to play")
            Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerFailedToPlayText)
        End If

        ExitMethod2(debugLevel, "played in " & CStr(player.Reference))
        ' Success returns the player reference; every failure path above returns 0 together with a
        ' message.
        Return New IntegerResult(player.Reference)
    End Function

    '/// <summary>Actions the specified favourite item on the PlayoutEngine</summary>
    Public Async Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult) Implements IPlayoutManager.FavouritesCueItem
        Const debugLevel As DebugMode = DebugMode.Verbose
        EnterMethod2(debugLevel)
        MetricsWatcher.TrackEvent("FavouritesCueItem", Metrics.GetPropertiesFromPairsArray("favouriteIndex", favouriteIndex, "mediaId", mediaId.ToString))

        If Not IsAuthenticated() Then
            ExitMethod2(debugLevel, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
            Return New IntegerResult(0, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        If My.Application.Favourites Is Nothing Then
            ExitMethod2(debugLevel, "no Favourites model")
            Return New IntegerResult(0, MyriadDatabaseCore6.My.Resources.FavouritesResources.NoFavouritesText)
        End If

        Dim favouritesModel = My.Application.Favourites
        Dim item As FavouriteItemViewModel = Nothing
        If favouritesModel.CurrentSet IsNot Nothing Then
            If favouriteIndex > 0 Then
                ' Lookup rules match FavouritesPlayItem: index first, then media id, then a media
                ' id consistency check.
                item = favouritesModel.CurrentSet.FavouritesList.FirstOrDefault(Function(x) x.FavouriteIndex = favouriteIndex)
            ElseIf mediaId > 0 Then
                item = favouritesModel.CurrentSet.FavouritesList.FirstOrDefault(Function(x) x.MediaId = mediaId)
            End If
            If item IsNot Nothing AndAlso mediaId <> 0 AndAlso item.MediaId <> mediaId Then item = Nothing
        End If
        If item Is Nothing Then
            Dim mediaItem = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
            If mediaItem Is Nothing Then
                ExitMethod2(debugLevel, "mediaItem not found")
                Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaitemNotFoundText)
            End If
            item = New FavouriteItemViewModel(favouriteIndex, FavouritesTypeEnum.item, mediaItem)
        End If
        ' Apart from the failure message, this call is the only difference from
        ' FavouritesPlayItem; cueing rather than playing is left to the favourites model.
        Dim player = Await favouritesModel.CueFavouriteAsync(item, playMode, True)
        If player Is Nothing Then
            ExitMethod2(debugLevel, "failed to Cue")
            Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToCueText)
        End If

        ExitMethod2(debugLevel, "played in " & CStr(player.Reference))
        ' As with play, the result carries the reference of the player that accepted the cue.
        Return New IntegerResult(player.Reference)
    End Function

    '/// <summary>Plays a Favourites Split Group on the PlayoutEngine</summary>
    Public Async Function FavouritesPlaySplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesPlaySplitGroup
        Const debugLevel As DebugMode = DebugMode.Verbose
        EnterMethod2(debugLevel)
        MetricsWatcher.TrackEvent("FavouritesPlaySplitGroupItem", Metrics.GetPropertiesFromPairsArray("groupId", groupId))

        If Not IsAuthenticated() Then
            ExitMethod2(debugLevel, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
            Return New BooleanResult(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        If My.Application.Favourites Is Nothing Then
            ExitMethod2(debugLevel, "no Favourites model")
            Return New BooleanResult(MyriadDatabaseCore6.My.Resources.FavouritesResources.NoFavouritesText)
        End If

        Dim favouritesModel = My.Application.Favourites

        ' Both the network sets and the split manager connection must exist before a group can be
        ' actioned; each missing piece has its own message so the caller can tell them apart.
        If favouritesModel.NetworkSets Is Nothing Then
            ExitMethod2(debugLevel, "no Favourites Split Groups")
            Return New BooleanResult(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoFavouritesSplitGroupsText)
        End If
        If favouritesModel.SplitManagerConnection Is Nothing Then
            ExitMethod2(debugLevel, "Not connected to a Split Manager")
            Return New BooleanResult(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotConnectedToSplitManagerText)
        End If

        ' Builds a play action for the group, stamped with the current UTC time; the two -1
        ' arguments are passed through as they stand.
        Dim data As New SplitGroupActionEventArgs(-1, SplitActionEventArgsBase.ActionTypeEnum.play, groupId, -1, DateTime.UtcNow)
        Dim result = Await favouritesModel.SplitManagerConnection.PlaySplitGroupAsync(data)
        ' The connection reports success as a Boolean, and false is turned into the
        ' player-failed-to-play message.
        If Not result Then
            ExitMethod2(debugLevel, "failed to play")
            Return New BooleanResult(MyriadPlayoutCore6.My.Resources.CommandResources.PlayerFailedToPlayText)
        End If

        ExitMethod2(debugLevel, "played")
        ' Success returns the shared true result, with no player reference, because the split
        ' manager rather than a local player handles the group.
        Return BooleanResult.TrueResult
    End Function

#End Region

End Class

End Namespace

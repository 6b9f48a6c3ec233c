' Exposes the application's favourites model over Web API: reading the current set, listing sets
' by type, loading one named set from its file, and playing or cueing a single item. Every action
' reads My.Application.Favourites directly and returns a result wrapper holding either a value or
' a resource message, instead of throwing. Web API builds a new controller for each request
' through the parameterless constructor, which creates no watcher, so request counts go through
' the one static instance's ObjectWatcher. Play and cue look up an item in the current set by
' index, or else by media id, and fall back to reading the media item from the database.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports System.Web.Http

Namespace Connections.Api
''' <summary>
''' Favourites
''' </summary>
''' <seealso cref="System.Web.Http.ApiController" />
Public Class FavouritesController
    Inherits ApiController

    ''' <summary>
    ''' Only set when the instance is built with isSharedInstance True, so on request instances it
    ''' stays Nothing and every action counts through SharedInstance.SharedMetrics instead.
    ''' </summary>
    Friend SharedMetrics As ObjectWatcher
    ''' <summary>
    ''' Built once when the type is first used, so its watcher lives as long as the type and
    ''' counters add up across all requests.
    ''' </summary>
    Private Shared ReadOnly SharedInstance As New FavouritesController(True)
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FavouritesController"/> class.
    ''' </summary>
    Public Sub New()
        ' nothing
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FavouritesController"/> class.
    ''' </summary>
    ''' <param name="isSharedInstance">if set to <c>true</c> [is shared instance].</param>
    Public Sub New(ByVal isSharedInstance As Boolean)
        ' Passing False does the same as the parameterless constructor and leaves SharedMetrics
        ' Nothing.
        If isSharedInstance Then
            SharedMetrics = New ObjectWatcher(Me, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Gets the current set.
    ''' </summary>
    ''' <returns>The current set</returns>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetCurrentSet() As ObjectResult(Of FavouritesSet)
        BRDebug.EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetCurrentSet")
        BRDebug.ExitMethod()

        ' Both null-conditional steps mean a missing application, Favourites model or current set
        ' gives a wrapper around Nothing with no message, unlike the other actions, which report
        ' FavouritesAreNotAvailableText.
        Return New ObjectResult(Of FavouritesSet)(My.Application?.Favourites?.CurrentSet)
    End Function

    ''' <summary>
    ''' Gets the list of sets of the provided type.
    ''' </summary>
    ''' <param name="setsType">The type of set list to return.</param>
    ''' <returns>List of sets</returns>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetSetsList(setsType As FavouritesTypeEnum) As ObjectResult(Of FavouritesSetList)
        BRDebug.EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetSetsList")
        ' A second counter is keyed by the enum name, so a Personal request increments both
        ' "GetSetsList" and "GetSetsList.Personal", which gives a total and a per-type breakdown.
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"GetSetsList.{setsType.ToString}")

        If My.Application.Favourites Is Nothing Then
            BRDebug.ExitMethod("no Favourites model")
            Return New ObjectResult(Of FavouritesSetList)(Nothing, My.Resources.FavouritesResources.FavouritesAreNotAvailableText)
        End If

        With My.Application.Favourites
            ' A value outside the three handled cases, such as None, leaves the Select and falls
            ' through to the unknown set type result below.
            Select Case setsType
                Case FavouritesTypeEnum.Personal
                    BRDebug.ExitMethod("Returning Personal Sets")
                    Return New ObjectResult(Of FavouritesSetList)(.PersonalSets)
                Case FavouritesTypeEnum.Shared
                    BRDebug.ExitMethod("Returning Shared Sets")
                    Return New ObjectResult(Of FavouritesSetList)(.SharedSets)
                Case FavouritesTypeEnum.Network
                    BRDebug.ExitMethod("Returning Network Sets")
                    Return New ObjectResult(Of FavouritesSetList)(.NetworkSets)
            End Select
        End With

        BRDebug.ExitMethod("Unknown Set Type")
        Return New ObjectResult(Of FavouritesSetList)(Nothing, My.Resources.PlayoutStringResources.UnknownSetTypeErrorText)
    End Function

    ''' <summary>
    ''' Gets the favourites set with the provided title (load from disk if not already loaded if appropriate).
    ''' </summary>
    ''' <param name="setsType">The type of set list to use.</param>
    ''' <param name="title">The title of the set to get</param>
    ''' <returns>Set</returns>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Async Function GetSet(setsType As FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet))
        BRDebug.EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetSet")
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"GetSet.{setsType.ToString}")

        If My.Application.Favourites Is Nothing Then
            BRDebug.ExitMethod("no Favourites model")
            Return New ObjectResult(Of FavouritesSet)(Nothing, My.Resources.FavouritesResources.FavouritesAreNotAvailableText)
        End If
        With My.Application.Favourites
            Dim shortSetItem As FavouritesSetListItem = Nothing
            Select Case setsType
                Case FavouritesTypeEnum.Personal
                    ' Titles match case-insensitively under the invariant culture and the first
                    ' match wins, so of two sets named "News" and "news" the earlier one in Items
                    ' is used; a Nothing title matches nothing.
                    shortSetItem = .PersonalSets.Items.FirstOrDefault(Function(s) s.Title.Equals(title, StringComparison.InvariantCultureIgnoreCase))

                Case FavouritesTypeEnum.Shared
                    shortSetItem = .SharedSets.Items.FirstOrDefault(Function(s) s.Title.Equals(title, StringComparison.InvariantCultureIgnoreCase))
                Case FavouritesTypeEnum.Network
                    ' Only the network list is checked for Nothing here; the personal and shared
                    ' lists are used without a check.
                    If .NetworkSets Is Nothing Then
                        BRDebug.ExitMethod("No Network Sets")
                        Return New ObjectResult(Of FavouritesSet)(Nothing, My.Resources.GeneralResources.NoNetworkSetsText)
                    End If
                    shortSetItem = .NetworkSets.Items.FirstOrDefault(Function(s) s.Title.Equals(title, StringComparison.InvariantCultureIgnoreCase))
                Case Else
                    BRDebug.ExitMethod("Unknown Set Type")
                    Return New ObjectResult(Of FavouritesSet)(Nothing, My.Resources.GeneralResources.UnknownSetTypeText)
            End Select

            If shortSetItem Is Nothing Then
                ' No matching title returns Nothing itself, not a wrapped message, so the caller
                ' gets no result object at all.
                Return Nothing
            End If

            ' A new set is built with the model's database and station id on every call, so the
            ' set is always read from its file, never taken from an already loaded instance.
            Dim set1 As New FavouritesSet(setsType, .MyriadDatabase, .StationId)
            Dim loadResult As BooleanResult = Await set1.LoadFromFileAsync(shortSetItem.Filename)
            ' If loadResult is Nothing, the comparison gives Nothing, which If treats as not true,
            ' so the code goes on and returns the set as if it had loaded.
            If loadResult?.Result = False Then
                BRDebug.ExitMethod("Set could not be loaded")
                ' The requested title, not the file name, goes into the not-found message.
                Return New ObjectResult(Of FavouritesSet)(Nothing, String.Format(MyriadDatabaseCore6.My.Resources.FavouritesResources.FavouritesSetValueNotFoundErrorText, title))
            End If
            BRDebug.ExitMethod("Returning  Sets")
            Return New ObjectResult(Of FavouritesSet)(set1)
        End With

    End Function

    ''' <summary>
    ''' Plays an Item
    ''' </summary>
    '''          <param name="favouriteIndex">The index</param>      
    '''          <param name="mediaId">The MediaId</param>      
    '''          <param name="playMode">The playmode</param>
    ''' <returns> COde/Description</returns>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function PlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        BRDebug.EnterMethod()

        If My.Application.Favourites Is Nothing Then
            BRDebug.ExitMethod("no Favourites model")
            Return New IntegerResult(0, My.Resources.FavouritesResources.FavouritesAreNotAvailableText)
        End If

        With My.Application.Favourites
            Dim favouriteItemVM As FavouriteItemViewModel = Nothing
            If .CurrentSet IsNot Nothing Then
                ' Index takes precedence: mediaId is used for the lookup only when favouriteIndex
                ' is zero or negative.
                If favouriteIndex > 0 Then
                    'try by index
                    favouriteItemVM = .CurrentSet.FavouritesList.FirstOrDefault(Function(i) i.FavouriteIndex = favouriteIndex)
                ElseIf mediaId > 0 Then
                    'try by media id
                    favouriteItemVM = .CurrentSet.FavouritesList.FirstOrDefault(Function(i) i.MediaId = mediaId)
                End If
                ' With mediaId 0, the index alone decides the item; otherwise both must agree. For
                ' example, index 3 with mediaId 42 finds the item at index 3, but if its MediaId
                ' is 57 it is dropped and media 42 is read from the database instead.
                If favouriteItemVM IsNot Nothing AndAlso mediaId <> 0 Then
                    'double-check media Id
                    If favouriteItemVM.MediaId <> mediaId Then
                        favouriteItemVM = Nothing
                    End If
                End If
            End If
            'see if we need to create our own fav list item
            If favouriteItemVM Is Nothing Then
                ' Runs when the current set is Nothing, neither lookup matched, or the media id
                ' check rejected the match, so an item can be played even if it is in no set.
                Dim mediaItem As MediaItem = .MyriadDatabase.Media.ReadItem(mediaId, True)
                If mediaItem Is Nothing Then
                    BRDebug.ExitMethod("mediaItem not found")
                    Return New IntegerResult(0, My.Resources.DatabaseResources.MediaItemNotFoundText)
                End If
                ' The ad hoc item keeps the caller's favouriteIndex but has type None, which marks
                ' it as not belonging to any favourites set.
                favouriteItemVM = New FavouriteItemViewModel(favouriteIndex, FavouritesTypeEnum.None, mediaItem)
            End If
            ' A Nothing player is the only failure signal from the model; it becomes a zero result
            ' with a message.
            Dim player As MediaPlayerBase = Await .PlayFavouriteAsync(favouriteItemVM, playMode, True)
            If player Is Nothing Then
                BRDebug.ExitMethod("failed to play")
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.FailedToPlayInPlayerText)
            End If
            BRDebug.ExitMethod("played in " & player.Reference)
            ' On success the integer carries the Reference of the player that took the item, and
            ' each failure path returns 0 with its message.
            Return New IntegerResult(player.Reference)
        End With
    End Function

    ''' <summary>
    ''' Cues an Item
    ''' </summary>
    '''        <param name="favouriteIndex">The index</param>      
    '''          <param name="mediaId">The MediaId</param>      
    '''          <param name="playMode">The playmode</param>
    ''' <returns> COde/Description</returns>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function CueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        BRDebug.EnterMethod()
        ' Cue counts by play mode rather than by set type, giving "CueItem" plus, for example,
        ' "CueItem.<mode name>".
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "CueItem")
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"CueItem.{playMode.ToString}")

        If My.Application.Favourites Is Nothing Then
            BRDebug.ExitMethod("no Favourites model")
            Return New IntegerResult(0, My.Resources.FavouritesResources.FavouritesAreNotAvailableText)
        End If

        With My.Application.Favourites
            Dim favouriteItemVM As FavouriteItemViewModel = Nothing
            If .CurrentSet IsNot Nothing Then
                ' Same lookup order as PlayItem: index first, media id only when the index is not
                ' positive, then the media id cross-check below.
                If favouriteIndex > 0 Then
                    'try by index
                    favouriteItemVM = .CurrentSet.FavouritesList.FirstOrDefault(Function(i) i.FavouriteIndex = favouriteIndex)
                ElseIf mediaId > 0 Then
                    'try by media id
                    favouriteItemVM = .CurrentSet.FavouritesList.FirstOrDefault(Function(i) i.MediaId = mediaId)
                End If
                If favouriteItemVM IsNot Nothing AndAlso mediaId <> 0 Then
                    'double-check media Id
                    If favouriteItemVM.MediaId <> mediaId Then
                        favouriteItemVM = Nothing
                    End If
                End If
            End If
            'see if we need to create our own fav list item
            If favouriteItemVM Is Nothing Then
                ' Reads from the application-level database, while PlayItem reads through the
                ' favourites model's MyriadDatabase, so the two actions can look in different
                ' places.
                Dim mediaItem As MediaItem = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
                If mediaItem Is Nothing Then
                    BRDebug.ExitMethod("mediaItem not found")
                    Return New IntegerResult(0, My.Resources.PlayoutStringResources.MediaitemNotFoundText)
                End If
                favouriteItemVM = New FavouriteItemViewModel(favouriteIndex, FavouritesTypeEnum.None, mediaItem)
            End If
            ' Cueing goes through the model's CueFavouriteAsync with the same item and play mode
            ' rules as playing; a Nothing player again means failure.
            Dim player As MediaPlayerBase = Await .CueFavouriteAsync(favouriteItemVM, playMode, True)
            If player Is Nothing Then
                BRDebug.ExitMethod("failed to Cue")
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.FailedToCueText)
            End If
            BRDebug.ExitMethod("played in " & player.Reference)
            ' The returned Reference identifies the player the item was cued into, so the caller
            ' can act on that player later.
            Return New IntegerResult(player.Reference)
        End With
    End Function

End Class
End Namespace

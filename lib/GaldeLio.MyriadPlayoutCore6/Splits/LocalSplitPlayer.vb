Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork

Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>
    ''' A split station's own player: it cues, plays and dumps the station's advert breaks on the
    ''' station's media engine as its split manager asks, as far as the enabler code allows split
    ''' breaks, and tells the station when a break starts and ends and when its breaks change.
    ''' </summary>
    Public Class LocalSplitPlayer
        Inherits SplitPlayerBase

        Public Event SplitAdvertBreakNotification(sender As SplitPlayerBase, e As SplitBreakNotificationEventArgs)
        Public Event SplitBreakInformationUpdated(sender As SplitPlayerBase, breaks As List(Of AdvertBreak))

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _MediaEngine As MediaEngine
        Private ReadOnly _SplitBreaks As Boolean?
        Private ReadOnly _SplitGroups As Boolean?
        Private ReadOnly _AdvertBreaks As New List(Of AdvertBreak)
        Private WithEvents _BreakPlayer As MediaPlayerBase
        Private _CuedBreakDateTimeUtc As Date = Date.MinValue

        Sub New(database As MyriadDatabase, stationId As Integer, attributesStationId As Integer, mediaEngine As MediaEngine, settings As StationSettings.SplitSettingsClass, splitBreaks As Boolean?, splitGroups As Boolean?)
            MyBase.New(stationId)
            _Database = database
            Me.AttributesStationId = attributesStationId
            _MediaEngine = mediaEngine
            Me.Settings = settings
            _SplitBreaks = splitBreaks
            _SplitGroups = splitGroups
        End Sub

        Public ReadOnly Property AttributesStationId As Integer
        Public ReadOnly Property Settings As StationSettings.SplitSettingsClass
        Public Property OnAir As OnAirControl
        ''' <summary>The station's connections, told of what the split player plays.</summary>
        Public ReadOnly Property ExternalConnections As New List(Of IMyriadConnection)
        ''' <summary>The reference time of the break that plays; Date.MinValue while none plays.</summary>
        Public ReadOnly Property CurrentAdvertBreakDateTimeUtc As Date = Date.MinValue

        ''' <summary>Starts the player: it needs the station's media engine, and reads the station's advert breaks.</summary>
        Public Async Function StartupAsync(silentMode As Boolean) As Task(Of BooleanResult)
            If _MediaEngine Is Nothing Then Return New BooleanResult(False, "No media engine")
            Await Task.Run(Sub() ReadAdvertBreaks(silentMode))
            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' Reads the station's advert breaks from its log, from this hour for the hours the split
        ''' settings query: the commercials with a reference time, one break for each time.
        ''' </summary>
        Public Sub ReadAdvertBreaks(silentMode As Boolean)
            Dim log = _Database?.GetSharedPlayoutLog(StationId, silentMode)
            If log Is Nothing Then Return
            Dim hourUtc = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour)
            Dim lastHourUtc = hourUtc.AddHours(Math.Max(1, If(Settings?.NumberHoursToQuery, 1)) - 1)
            Dim items = log.ReadItems(New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc), 0),
                                      New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(lastHourUtc), ILog.SequenceLastHourIndex), LogItemAdditionalInfoEnum.All, "", silentMode)
            If items Is Nothing Then Return
            SetAdvertBreaks(From i In items
                            Where i.ReferenceDateTimeUtc > Date.MinValue AndAlso i.MediaItem IsNot Nothing AndAlso (i.MediaItem.ItemType = MediaItemTypes.Commercial OrElse i.MediaItem.ItemType = MediaItemTypes.AdvertNetMediaTraffic)
                            Group By i.ReferenceDateTimeUtc Into Group
                            Select New AdvertBreak With {.ReferenceDateTimeUtc = ReferenceDateTimeUtc, .Items = Group.ToList})
        End Sub

        ''' <summary>The station's advert breaks the player knows, in the order they were given.</summary>
        Public Function GetAdvertBreaks() As List(Of AdvertBreak)
            SyncLock _AdvertBreaks
                Return _AdvertBreaks.ToList
            End SyncLock
        End Function

        ''' <summary>Replaces the station's advert breaks and tells the station.</summary>
        Public Sub SetAdvertBreaks(breaks As IEnumerable(Of AdvertBreak))
            Dim newBreaks = If(breaks?.ToList, New List(Of AdvertBreak))
            SyncLock _AdvertBreaks
                _AdvertBreaks.Clear()
                _AdvertBreaks.AddRange(newBreaks)
            End SyncLock
            RaiseEvent SplitBreakInformationUpdated(Me, newBreaks)
        End Sub

        Public Overrides Async Sub PerformSplitBreakAction(e As SplitBreakActionEventArgs)
            Select Case e.ActionType
                Case SplitActionEventArgsBase.ActionTypeEnum.Cue
                    Await CueBreakAsync(e.BreakDateUtc)
                Case SplitActionEventArgsBase.ActionTypeEnum.Play
                    Await PlayBreakAsync(e.BreakDateUtc)
                Case SplitActionEventArgsBase.ActionTypeEnum.Dump, SplitActionEventArgsBase.ActionTypeEnum.DumpAll
                    Await DumpBreakAsync()
            End Select
        End Sub

        ''' <summary>Split groups are played by remote split players; a dump still stops the break that plays here.</summary>
        Public Overrides Async Sub PerformSplitGroupAction(e As SplitGroupActionEventArgs)
            If e.ActionType = SplitActionEventArgsBase.ActionTypeEnum.DumpAll Then Await DumpBreakAsync()
        End Sub

        ''' <summary>Loads the break of that reference time into a free player (reading the station's breaks again when it isn't known); False when split breaks aren't allowed or the break or a player is missing.</summary>
        Public Async Function CueBreakAsync(breakDateUtc As Date) As Task(Of Boolean)
            If Not _SplitBreaks.GetValueOrDefault OrElse _MediaEngine Is Nothing Then Return False
            Dim advertBreak = GetAdvertBreaks.FirstOrDefault(Function(b) b.ReferenceDateTimeUtc = breakDateUtc)
            If advertBreak Is Nothing Then
                ' A break not known yet (a later hour, or added since) is looked for in the log again.
                Await Task.Run(Sub() ReadAdvertBreaks(True))
                advertBreak = GetAdvertBreaks.FirstOrDefault(Function(b) b.ReferenceDateTimeUtc = breakDateUtc)
                If advertBreak Is Nothing Then Return False
            End If
            Dim player = If(_BreakPlayer, _MediaEngine.MediaPlayers.GetAvailablePlayer(MediaContentTypesEnum.Audio))
            If player Is Nothing Then Return False
            Dim list As New MediaList
            list.AddRange(From i In advertBreak.Items Where i.MediaItem IsNot Nothing Select New MediaListItem With {.MediaItem = i.MediaItem})
            If Not Await player.CueListAsync(list, New MediaPlayerBase.ItemParams) Then Return False
            _BreakPlayer = player
            _CuedBreakDateTimeUtc = breakDateUtc
            Return True
        End Function

        ''' <summary>Plays the break of that reference time, cueing it first where another is cued.</summary>
        Public Async Function PlayBreakAsync(breakDateUtc As Date) As Task(Of Boolean)
            If _BreakPlayer Is Nothing OrElse _CuedBreakDateTimeUtc <> breakDateUtc Then
                If Not Await CueBreakAsync(breakDateUtc) Then Return False
            End If
            If Not Await _BreakPlayer.PlayAsync(ActionSourceEnum.eAutomation) Then Return False
            _CurrentAdvertBreakDateTimeUtc = breakDateUtc
            Dim firstItem = GetAdvertBreaks.FirstOrDefault(Function(b) b.ReferenceDateTimeUtc = breakDateUtc)?.Items.FirstOrDefault
            If firstItem IsNot Nothing AndAlso MyriadConnectionBase.SetCurrentLogItemOverride(Me, _Database, StationId, firstItem) Then Await SendCurrentAndNextLogItemsAsync()
            RaiseEvent SplitAdvertBreakNotification(Me, New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.OutgoingBreakStart, breakDateUtc))
            Return True
        End Function

        ''' <summary>Tells the station's connections what now plays, the break's item first.</summary>
        Private Async Function SendCurrentAndNextLogItemsAsync() As Task
            For Each connection In ExternalConnections.ToList
                Await connection.SendCurrentAndNextLogItemsAsync()
            Next
        End Function

        ''' <summary>A break that plays to its end ends as a dump ends it (its player closes itself).</summary>
        Private Async Sub BreakPlayer_ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _BreakPlayer.ActionEvent
            If e.Action = ActionEnum.Ended Then Await DumpBreakAsync(False)
        End Sub

        ''' <summary>Stops and unloads the break; a break that played is reported as ended.</summary>
        Public Async Function DumpBreakAsync(Optional closePlayer As Boolean = True) As Task(Of Boolean)
            Dim player = _BreakPlayer
            If player Is Nothing Then Return False
            _BreakPlayer = Nothing
            _CuedBreakDateTimeUtc = Date.MinValue
            If closePlayer Then Await player.CloseAsync(ActionSourceEnum.eAutomation)
            Dim playedBreak = _CurrentAdvertBreakDateTimeUtc
            _CurrentAdvertBreakDateTimeUtc = Date.MinValue
            If MyriadConnectionBase.ClearCurrentLogItemOverride(Me, StationId) Then Await SendCurrentAndNextLogItemsAsync()
            If playedBreak > Date.MinValue Then RaiseEvent SplitAdvertBreakNotification(Me, New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.OutgoingBreakEnd, playedBreak))
            Return True
        End Function
    End Class
End Namespace

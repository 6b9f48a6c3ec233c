' Dispatches remote On Air commands for one station, where the verb picks an action and
' parametersArray(0) names the station. Before the Select Case runs, the verb must be present, the
' station id must resolve, and the station must be active and have an OnAir controller. Get verbs
' read the station's shared current info and return it as JSON or a comma-separated string. Set
' verbs replace now-playing items or show details, then synchronise and push the new state to the
' media engine, billboard file, external connections and split manager. Each return is preceded by
' a TraceOut matching the TraceIn on entry.
Option Explicit On
Option Strict On

Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Connections

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

#Region " Handling Commands - OnAir "
    ''' <summary>
    ''' Returns a PerformResult whose code reports the outcome. The second argument is an optional
    ''' message, and for Get verbs the third argument carries the payload string.
    ''' parametersArray(0), when present, is read as the station id; the meaning of later entries
    ''' depends on the verb.
    ''' </summary>
    Public Overrides Function HandleOnAirCommand(ByVal objectVerb As String, ByVal parametersArray() As String) As PerformResult
        Const CThisMethodName As String = "HandleOnAirCommand"
        bsTrace.TraceIn(5, "")

        ' A blank or whitespace-only verb is rejected before any station lookup, so no station
        ' state is touched.
        If String.IsNullOrWhiteSpace(objectVerb) Then
            bsTrace.TraceOut(5, "failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.NoVerb,
                                     CommandResources.NoVerbText)
        End If

        ' Lets just see what we are asked to do. 
        Dim OcCmd As OnAirCommandTypeEnum = CType(0, OnAirCommandTypeEnum)
        ' TryParse ignores case, so "setonair" and "SetOnAir" pick the same branch. Its Boolean
        ' result is discarded, and a failed parse leaves OcCmd at zero.
        [Enum].TryParse(objectVerb, True, OcCmd)

        ' With no parameters an empty string is passed, so every verb, the Get verbs included,
        ' needs a station id in the first slot. A negative return means the id was missing or the
        ' station is not open.
        Dim StationId As Integer = GetStationId(If(parametersArray.Length = 0, "", parametersArray(0)), True)

        If StationId < 0 Then
            bsTrace.TraceOut(5, "failed, no station ID or station not open")
            Return New PerformResult(PerformResult.ResultEnum.StationNotValidOrOpen,
                                     CommandResources.StationIdNotValidOrStationNotOpenText)
        End If

        Dim StationInfo As ActiveStationInfo = Nothing
        ' An id can pass GetStationId and still be absent from ActiveStations; that case gives the
        ' same result code with a different message.
        If Not My.Application.ActiveStations.TryGetValue(StationId, StationInfo) Then
            bsTrace.TraceOut(5, "failed, station not open")
            Return New PerformResult(PerformResult.ResultEnum.StationNotValidOrOpen,
                                     DatabaseResources.StationNotOpenText)
        End If

        ' The null-conditional covers both a Nothing entry in the dictionary and a station without
        ' an OnAir controller, so StationInfo and OnAirController are non-null from here on.
        If StationInfo?.OnAir Is Nothing Then
            bsTrace.TraceOut(5, "failed, station does not have OnAir Controller")
            Return New PerformResult(PerformResult.ResultEnum.StationNotValidOrOpen,
                                     CommandResources.StationDoesNotHaveOnairControllerText)
        End If

        Dim OnAirController As OnAirControl = StationInfo.OnAir

        Select Case OcCmd
            Case OnAirCommandTypeEnum.SetOnAir
                ' RequestOnAirControl reports whether control was taken, and its Boolean maps
                ' straight to Success or FailureGeneral.
                Dim Result As Boolean = OnAirController.RequestOnAirControl(OnAirControl.RequestReasonEnum.RemoteCommand, True)
                bsTrace.TraceOut(5, "result: " & Result.ToString)
                Return New PerformResult(If(Result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.FailureGeneral))

            Case OnAirCommandTypeEnum.SetOffAir
                ' ReleaseOnAirControl gives no result, so SetOffAir reports Success whenever the
                ' call returns without throwing.
                OnAirController.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.RemoteCommand, True)
                Dim Result As Boolean = True
                bsTrace.TraceOut(5, "result: " & Result.ToString)
                Return New PerformResult(If(Result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.FailureGeneral))
            Case OnAirCommandTypeEnum.GetOnAirStatus
                ' The status enum's name travels as the payload, not as the message.
                Dim Result As String = OnAirController.Status.ToString
                bsTrace.TraceOut(5, "result: " & Result.ToString)
                Return New PerformResult(PerformResult.ResultEnum.Success, "", Result)

            Case OnAirCommandTypeEnum.GetNowPlayingIds
                ' Missing current info, or a Nothing list, gives Success with an empty payload
                ' rather than an empty JSON array. A list that exists but is empty serialises as
                ' "[]".
                Dim CurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(StationId)
                Dim Items = CurrentInfo?.GetCurrentOcpLogItems(True)
                If Items IsNot Nothing Then
                    Try
                        ' Each LogItem is reduced to a SimpleNowPlayingItem, so the JSON carries
                        ' only that shape. SetNowPlaying accepts the same shape back.
                        Dim SimpleList As New List(Of SimpleNowPlayingItem)
                        For Each Item In Items
                            SimpleList.Add(New SimpleNowPlayingItem(Item))
                        Next
                        Dim Encoded As String = Newtonsoft.Json.JsonConvert.SerializeObject(SimpleList)
                        bsTrace.TraceOut(5, "result: " & Encoded)
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", Encoded)
                    Catch ex As Exception
                        bsTrace.TraceOut(5, "Failed to serialize")
                        Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                                 String.Format(CommandResources.FailedToSerializeResultsColonText, ex.Message))
                    End Try
                Else
                    bsTrace.TraceOut(5, "result: (No current items)")
                    Return New PerformResult(PerformResult.ResultEnum.Success,
                                             "", "")
                End If

            Case OnAirCommandTypeEnum.SetNowPlaying
                ' Needs the station id plus a JSON array of SimpleNowPlayingItem in
                ' parametersArray(1); any extra entries are ignored.
                If parametersArray Is Nothing OrElse parametersArray.Length < 2 Then
                    bsTrace.TraceOut(5, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameters,
                                             CommandResources.NoParametersRequireStationidJsonstringText)
                End If

                Dim CurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(StationId)
                If CurrentInfo IsNot Nothing Then
                    ' Without current info or a QAE state nothing is changed, and control falls
                    ' through to the StationCannotBeFound result after the If blocks.
                    If StationInfo?.Qae?.QaeState IsNot Nothing Then
                        Try
                            ' JSON "null" deserialises to Nothing and reaches the Else branch.
                            ' "[]" gives an empty list, which clears now playing and still reports
                            ' Success with 0 items. Malformed JSON throws and is caught below.
                            Dim Itemslist = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of SimpleNowPlayingItem))(parametersArray(1))
                            If Itemslist IsNot Nothing Then


                                With StationInfo

                                    ' A list of items to "go on air". There will only really be more than one item if we need to add dynamic element.
                                    Dim NewItems As New List(Of LogItem)


                                    For Each Context In Itemslist
                                        Dim Item As LogItem = Nothing

                                        ' If we have a real mediaid, then lets just get that.
                                        If Context.MediaId > 0 Then
                                            ' A MediaId of zero or less skips the lookup. A
                                            ' positive id whose lookup returns Nothing also falls
                                            ' through to a new LogItem, so FillLogItem always has
                                            ' an item to write into.
                                            Item = .MyriadLog.GetNewLogItemFromMediaId(Context.MediaId)
                                        End If
                                        ' If not, then create a brand new item for us to play.
                                        If Item Is Nothing Then
                                            Item = New LogItem
                                        End If

                                        ' Now copy all the stuff that we get passed in. This covers the situation where we have not identified 'Context' as 
                                        ' being one of our saved media items.
                                        Context.FillLogItem(Item)

                                        ' Add this to the list of items to play.
                                        NewItems.Add(Item)
                                    Next

                                    ' Now we just set the start time of the first item.
                                    If NewItems.Count > 0 Then
                                        ' Only the first item is stamped with the current UTC
                                        ' time; later items keep whatever the lookup or
                                        ' FillLogItem gave them. The Count check stops First from
                                        ' throwing on an empty list.
                                        NewItems.First.EstimatedStartDateTimeUtc = DateTime.UtcNow
                                    End If

                                    ' Clear and AddItems run under CurrentOcpLogItemsLock, so code
                                    ' taking the same lock never sees the list half replaced.
                                    SyncLock CurrentInfo.CurrentOcpLogItemsLock
                                        ' We need to remember what Now Playing items were playing, this is CurrentOcpLogItems.
                                        CurrentInfo.CurrentOcpLogItems.Clear()
                                        CurrentInfo.CurrentOcpLogItems.AddItems(NewItems)
                                    End SyncLock

                                    ' And sync it to everyone else.
                                    MyriadConnectionBase.SynchroniseStationCurrentInfo(StationId, True, False, Nothing)

                                    ' Whack it into the external Media Engine.
                                    .MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(Newtonsoft.Json.JsonConvert.SerializeObject(CurrentInfo.GetCurrentOcpLogItems(True)))
                                    ' The shared list is replaced and synchronised before these
                                    ' pushes because the media engine call reads back
                                    ' GetCurrentOcpLogItems rather than NewItems. None of these
                                    ' calls is awaited, so Success can return before they finish.
                                    ' ToList hands the billboard writer its own copy of NewItems.
                                    .MyriadLog.WriteBillboardFileAsync(NewItems.ToList)

                                    ' The ?. skips a Nothing entry; each remaining connection is
                                    ' asked to resend current and next items.
                                    For Each Connection In .ExternalConnections
                                        Connection?.SendCurrentAndNextLogItemsAsync()
                                    Next
                                    .SplitManager?.SendCurrentAndNextLogItemsAsync()

                                    bsTrace.TraceOut(5, $"result: {NewItems.Count} items")
                                    Return New PerformResult(PerformResult.ResultEnum.Success)
                                End With
                            Else
                                bsTrace.TraceOut(5, "Failed, json deserialized to empty object")
                                Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                                         CommandResources.FailedJsonDeserializedToEmptyObjectText)
                            End If
                        Catch ex As Exception
                            ' Any exception inside the Try is reported with the deserialise
                            ' message, not only one from DeserializeObject. That includes
                            ' exceptions from building log items, the locked swap and starting the
                            ' pushes.
                            bsTrace.TraceOut(5, "Failed to deserialize json")
                            Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                                         String.Format(CommandResources.FailedToDeserializeJsonColonText, ex.Message))
                        End Try
                    End If
                End If
                bsTrace.TraceOut(5, "result: (station not found)")
                Return New PerformResult(PerformResult.ResultEnum.StationNotValidOrOpen,
                                         CommandResources.StationCannotBeFoundText)

            Case OnAirCommandTypeEnum.GetCurrentFirstItemId
                Dim CurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(StationId)
                ' The ?. chain yields Nothing when there is no current info, no list or an empty
                ' list. A blank LogItem then stands in, so the string is still built from its
                ' default values.
                Dim FirstItem As LogItem = CurrentInfo?.GetCurrentOcpLogItems(True)?.FirstOrDefault
                If FirstItem Is Nothing Then
                    FirstItem = New LogItem
                End If
                Try
                    ' Double quotes are stripped from the title and artist because each is wrapped
                    ' in quotes in the output; commas are left as they are. A Nothing title or a
                    ' missing first artist becomes an empty string.
                    Dim Title As String = If(FirstItem.ItemTitle, "").Replace("""", "")

                    Dim Artist As String = If(FirstItem.Artists.FirstOrDefault?.ArtistName, "").Replace("""", "")

                    ' Example: MediaId 1234, title She Said "Yes" and first artist Band give
                    ' 1234,"She Said Yes","Band", then a comma and the name of the ItemType value.
                    ' Only the first artist is included.
                    Dim Result As String = String.Format("{0},""{1}"",""{2}""," &
                                                         "{3}",
                                                         FirstItem.MediaId.ToInvariantString,
                                                         Title, Artist, FirstItem.ItemType.ToString)

                    bsTrace.TraceOut(5, "result: " & Result)
                    Return New PerformResult(PerformResult.ResultEnum.Success, "", Result)
                Catch ex As Exception
                    bsTrace.TraceOut(5, "Failed to serialize")
                    Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                             String.Format(CommandResources.FailedToSerializeResultsColonText, ex.Message))
                End Try

            Case OnAirCommandTypeEnum.SetNewNowPlayingString
                ' Needs five entries: station id, media id, title, artist and item type. Anything
                ' past the fifth is ignored.
                If parametersArray Is Nothing OrElse parametersArray.Length < 5 Then
                    bsTrace.TraceOut(5, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameters,
                                             CommandResources.NoParametersRequireStationidMediaidItemtitleArtistnameItemtypeText)
                End If

                Dim CurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(StationId)
                If CurrentInfo IsNot Nothing Then
                    If StationInfo?.Qae?.QaeState IsNot Nothing Then
                        Try
                            ' Val reads the leading number, so "12abc" gives 12 and "abc" gives 0,
                            ' which later means a new item. A value too large for Integer makes
                            ' CInt throw, and the Catch turns that into FailureGeneral.
                            Dim MediaId As Integer = CInt(Val(parametersArray(1)))
                            Dim title As String = parametersArray(2)
                            Dim artist As String = parametersArray(3)
                            Dim itemType As String = parametersArray(4)
                            Dim iItemType As MyriadItemTypes = CType(0, MyriadItemTypes)
                            ' Case is ignored and the Boolean result is discarded; an unrecognised
                            ' type name leaves iItemType at zero.
                            [Enum].TryParse(itemType, True, iItemType)


                            With StationInfo
                                ' Start off getting what we want to go into now playing 
                                ' making sure that we have the correct minimum items in place.
                                Dim Item As LogItem = Nothing

                                ' If we have a real mediaid, then lets just get that.
                                If MediaId > 0 Then
                                    ' Same lookup-then-new-item fallback as SetNowPlaying, but
                                    ' only one item is built here. The fields below override
                                    ' stored values only where a value is given.
                                    Item = .MyriadLog.GetNewLogItemFromMediaId(MediaId)
                                End If
                                ' If not, then create a brand new item for us to play.
                                If Item Is Nothing Then
                                    Item = New LogItem
                                End If

                                Item.EstimatedStartDateTimeUtc = DateTime.UtcNow

                                ' An empty or Nothing title keeps the looked-up title, because VB
                                ' string comparison treats Nothing as empty.
                                If title > "" Then Item.ItemTitle = title

                                If artist > "" Then
                                    ' A non-empty artist replaces every existing artist with this
                                    ' single name.
                                    Item.Artists.Clear()
                                    Item.AddArtist(0, artist)
                                End If

                                ' Comparing with Nothing compares with the enum's zero value, so
                                ' the zero left by a failed parse keeps the item's existing type.
                                If iItemType <> Nothing Then Item.ItemType = iItemType

                                SyncLock CurrentInfo.CurrentOcpLogItemsLock
                                    ' Only slot 0 is replaced, so any following items stay:
                                    ' current items [A, B] become [Item, B]. An empty list gets
                                    ' Item added instead.
                                    If CurrentInfo.CurrentOcpLogItems.Count = 0 Then
                                        CurrentInfo.CurrentOcpLogItems.Add(Item)
                                    Else
                                        CurrentInfo.CurrentOcpLogItems(0) = Item
                                    End If
                                End SyncLock


                                ' And sync it to everyone else.
                                MyriadConnectionBase.SynchroniseStationCurrentInfo(StationId, True, False, Nothing)

                                ' Whack it into the external Media Engine.
                                .MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(Newtonsoft.Json.JsonConvert.SerializeObject(CurrentInfo.GetCurrentOcpLogItems(True)))
                                ' Unlike SetNowPlaying, the billboard writer gets the whole
                                ' current list read back after the swap, including any untouched
                                ' following items.
                                .MyriadLog.WriteBillboardFileAsync(CurrentInfo.GetCurrentOcpLogItems(True))

                                For Each Connection In .ExternalConnections
                                    Connection.SendCurrentAndNextLogItemsAsync()
                                Next

                                .SplitManager?.SendCurrentAndNextLogItemsAsync()

                                bsTrace.TraceOut(5, "")
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                            End With
                        Catch ex As Exception
                            ' Any exception in this Try, from parsing the media id through
                            ' starting the pushes, is reported with this same message.
                            bsTrace.TraceOut(5, "Failed to process new Now Playing string")
                            Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                                     String.Format(CommandResources.FailedToProcessNewNowPlayingStringColonText, ex.Message))
                        End Try
                    End If
                End If
                bsTrace.TraceOut(5, "result: (station not found)")
                Return New PerformResult(PerformResult.ResultEnum.StationNotValidOrOpen,
                                         CommandResources.StationCannotBeFoundText)

            Case OnAirCommandTypeEnum.GetNextPlayingIds
                Dim CurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(StationId)
                Dim Items = CurrentInfo?.GetCurrentOcpLogItems(True)
                If Items IsNot Nothing Then
                    Try
                        ' The LogItem objects are serialised as they are, not reduced to
                        ' SimpleNowPlayingItem. The list read is the same one GetNowPlayingIds
                        ' uses.
                        Dim Encoded As String = Newtonsoft.Json.JsonConvert.SerializeObject(Items)
                        bsTrace.TraceOut(5, "result: " & Encoded)
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", Encoded)
                    Catch ex As Exception
                        bsTrace.TraceOut(5, "Failed to serialize")
                        Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                                 String.Format(CommandResources.FailedToSerializeResultsColonText, ex.Message))
                    End Try
                Else
                    bsTrace.TraceOut(5, "result: (No current items)")
                    Return New PerformResult(PerformResult.ResultEnum.Success,
                                             "", "")
                End If

            Case OnAirCommandTypeEnum.GetCurrentShowDetails
                Dim CurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(StationId)
                If CurrentInfo IsNot Nothing Then
                    Try
                        ' ShowInformation is serialised whole. Without current info the result is
                        ' Success with an empty payload, matching the other Get verbs.
                        Dim Encoded As String = Newtonsoft.Json.JsonConvert.SerializeObject(CurrentInfo.ShowInformation)
                        bsTrace.TraceOut(5, "result: " & Encoded)
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", Encoded)
                    Catch ex As Exception
                        bsTrace.TraceOut(5, "Failed to serialize")
                        Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                                 String.Format(CommandResources.FailedToSerializeResultsColonText, ex.Message))
                    End Try
                Else
                    bsTrace.TraceOut(5, "result: (No current items)")
                    Return New PerformResult(PerformResult.ResultEnum.Success,
                                             "", "")
                End If

            Case OnAirCommandTypeEnum.SetCurrentShowDetails
                ' Needs the station id and a JSON ShowInformation object in parametersArray(1).
                If parametersArray Is Nothing OrElse parametersArray.Length < 2 Then
                    bsTrace.TraceOut(5, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameters,
                                             CommandResources.NoParametersRequireStationidJsonstringText)
                End If

                Dim CurrentInfo = MyriadConnectionBase.GetStationCurrentInfo(StationId)
                If CurrentInfo IsNot Nothing Then
                    ' The QAE state is written below, so without it nothing is changed and control
                    ' falls through to StationCannotBeFound.
                    If StationInfo?.Qae?.QaeState IsNot Nothing Then
                        Try
                            Dim ShowInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GaldeLio.MyriadCore6.NowPlaying.ShowInformation)(parametersArray(1))
                            If ShowInfo IsNot Nothing Then
                                With StationInfo
                                    ' Reference, name, title and presenters are written both to
                                    ' the QAE state and to the shared ShowInformation, so the two
                                    ' hold the same four values. These fields are copied even when
                                    ' empty.
                                    .Qae.QaeState.CurrentHourShowReference = ShowInfo.Reference
                                    .Qae.QaeState.CurrentHourShowName = ShowInfo.ShowName
                                    .Qae.QaeState.CurrentHourShowTitle = ShowInfo.ShowTitle
                                    .Qae.QaeState.CurrentHourShowPresenters = ShowInfo.ShowPresenters
                                End With

                                CurrentInfo.ShowInformation.Reference = ShowInfo.Reference
                                CurrentInfo.ShowInformation.ShowName = ShowInfo.ShowName
                                CurrentInfo.ShowInformation.ShowTitle = ShowInfo.ShowTitle
                                CurrentInfo.ShowInformation.ShowPresenters = ShowInfo.ShowPresenters

                                ' Login and full name are replaced only when non-empty, so a
                                ' payload without them keeps the user already recorded.
                                If ShowInfo.UserLoginName > "" Then CurrentInfo.ShowInformation.UserLoginName = ShowInfo.UserLoginName
                                If ShowInfo.UserFullName > "" Then CurrentInfo.ShowInformation.UserFullName = ShowInfo.UserFullName

                                ' The two flags are passed the other way round from the
                                ' now-playing branches. Connections and the split manager are then
                                ' asked to resend show info.
                                MyriadConnectionBase.SynchroniseStationCurrentInfo(StationId, False, True, Nothing)

                                If StationInfo.ExternalConnections IsNot Nothing Then
                                    For Each Connection In StationInfo.ExternalConnections
                                        Connection.SendCurrentShowInfoAsync()
                                    Next
                                End If

                                StationInfo.SplitManager?.SendCurrentShowInfoAsync()

                                bsTrace.TraceOut(5, $"result: '{ShowInfo.ShowName}' '{ShowInfo.Reference}'")
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                            Else
                                bsTrace.TraceOut(5, "Failed, json deserialized to empty object")
                                Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                                         CommandResources.FailedJsonDeserializedToEmptyObjectText)
                            End If
                        Catch ex As Exception
                            bsTrace.TraceOut(5, "Failed to deserialize json")
                            Return New PerformResult(PerformResult.ResultEnum.FailureGeneral,
                                                         String.Format(CommandResources.FailedToDeserializeJsonColonText, ex.Message))
                        End Try
                    End If
                End If
                bsTrace.TraceOut(5, "result: (station not found)")
                Return New PerformResult(PerformResult.ResultEnum.StationNotValidOrOpen,
                                         CommandResources.StationCannotBeFoundText)

            Case OnAirCommandTypeEnum.EnableInformationUpdates
                ' Only the controller's flag changes here; nothing is sent and the station's
                ' current info is untouched.
                OnAirController.IsSendingInformationUpdatesEnabled = True
                bsTrace.TraceOut(5, "Enabled Now Playing information")
                Return New PerformResult(PerformResult.ResultEnum.Success)
            Case OnAirCommandTypeEnum.DisableInformationUpdates
                OnAirController.IsSendingInformationUpdatesEnabled = False
                bsTrace.TraceOut(5, "Disabled Now Playing information")
                Return New PerformResult(PerformResult.ResultEnum.Success)
            ' Reached by any parsed value with no branch above, including the zero left by a
            ' failed TryParse when no handled member is zero. The verb text as received is echoed
            ' in the message.
            Case Else
                bsTrace.TraceOut(5, "failed, unknown command")
                Return New PerformResult(PerformResult.ResultEnum.InvalidVerb,
                                         String.Format(CommandResources.InvalidVerbColonText, objectVerb))
        End Select

    End Function

#End Region

End Class
End Namespace

' Dispatches media-library commands that arrive as a verb plus a string parameter array. The verb
' is parsed case-insensitively into MediaCommandTypeEnum, and each case checks its own parameter
' count and media ids before calling the database Media object. Most cases take a station id first
' and a media id second, but the workstation in-use checks read the media id from the first
' parameter. Most return paths log a short reason through ExitMethod. Each outcome is wrapped in a
' PerformResult that carries a result code, a message from the resource classes and, for query
' commands, a returned value. Asynchronous database calls are blocked on with
' GetAwaiter.GetResult, so each command completes synchronously on the caller's thread.
#Region " Imports "

Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayout6.My.Resources.CommandInfoResources

#End Region 'Imports

Namespace Commands
Partial Public Class Processor
    Inherits GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase

#Region " Properties & Member Variables "

#End Region 'Properties & Member Variables

#Region " Methods "

    ''' <summary>
    ''' A blank verb returns FailNoVerb, and a null or empty parameter array returns
    ''' FailInvalidParameters, before any case runs. After these checks every case can read
    ''' parametersArray(0) without a bounds check.
    ''' </summary>
    Public Overrides Function HandleMediaCommand(objectVerb As String, parametersArray() As String) As PerformResult
        Const THE_CMETHOD As String = "HandleMediaCommand"

        EnterMethod(THE_CMETHOD)

        If String.IsNullOrWhiteSpace(objectVerb) Then
            ExitMethod(THE_CMETHOD, "failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.FailNoVerb, CommandResources.NoVerbText)
        End If

        Dim theCommandType As MediaCommandTypeEnum = 0L
        ' Enum.TryParse ignores case and also accepts a numeric string, so the member name in any
        ' casing and its underlying number select the same case. A verb that fails to parse leaves
        ' zero here, which lands in Case Else unless a handled member has that value.
        System.Enum.TryParse(objectVerb, True, theCommandType)

        Dim theMyriadMedia = My.Application.MyriadDatabase.Media

        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            ExitMethod(THE_CMETHOD, "failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.FailInvalidParameters, GeneralResources.NoParametersText)
        End If

        ' Resolved once from the first parameter for every case; only the note commands pass it
        ' on, to ReadItem.
        Dim stationid = GetStationId(parametersArray(0), True)

        Select Case theCommandType
            Case MediaCommandTypeEnum.CreateMediaItem
                ' Needs station id, media id and file name, so two or fewer entries fail.
                If parametersArray.Count <= 2 Then
                    ExitMethod(THE_CMETHOD, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailInvalidParameters, FavouritesResources.CmdParametersRequiredStationidMediaidFilenameText)
                End If

                ' Val reads the leading number and ignores trailing text, so "42" and "42abc" both
                ' give 42 and "abc" gives 0. IsMediaIdValid then decides whether that id is
                ' accepted.
                Dim _mediaid As Integer = Val(parametersArray(1))

                If theMyriadMedia.IsMediaIdValid(_mediaid) = False Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, MediaResources.InvalidMediaIdText)
                End If

                ' The Try covers only the import calls; exceptions raised in the other cases are
                ' not caught in this method.
                Try

                    Dim filename = parametersArray(2)
                    ' Lowercasing makes "Show.ZIP" route to the transport-file import just like
                    ' ".zip". Any other extension, or none, falls through to the plain media-file
                    ' import.
                    Dim ext = IO.Path.GetExtension(filename).ToLower

                    If ext = ".zip" Then
                        Dim itf As New MyriadMedia.ImportTransportFileParams
                        ' GetAwaiter.GetResult blocks until the import finishes and rethrows the
                        ' task's own exception rather than an AggregateException, so the Catch
                        ' below reports the original message.
                        Dim res = theMyriadMedia.ImportTransportFileAsync(_mediaid, filename, itf, True).GetAwaiter.GetResult
                        ExitMethod(THE_CMETHOD, $"result: {res.ToString}")
                        ' A failed import maps to FailGeneralError, and FailureReason is passed as
                        ' the message for both outcomes.
                        Return New PerformResult(If(res.Success, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.FailGeneralError), res.FailureReason)
                    End If

                    Dim imp As New MyriadMedia.ImportMediaFileParams
                    Dim result = theMyriadMedia.ImportMediaFileAsync(_mediaid, filename, imp, True).GetAwaiter.GetResult
                    ExitMethod(THE_CMETHOD, $"result: {result.ToString}")
                    Return New PerformResult(If(result.Success, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.FailGeneralError), result.FailureReason)

                Catch ex As Exception
                    ExitMethod(THE_CMETHOD, $"failed: {ex.Message}")
                    Return New PerformResult(PerformResult.ResultEnum.FailGeneralError, ex.Message)
                End Try

            Case MediaCommandTypeEnum.DeleteMediaItem
                ' Delete needs only station id and media id, so two entries are enough.
                If parametersArray.Count <= 1 Then
                    ExitMethod(THE_CMETHOD, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailInvalidParameters, FavouritesResources.CmdParametersRequiredStationidMediaidText)
                End If

                Dim _mediaid As Integer = Val(parametersArray(1))

                If theMyriadMedia.IsMediaIdValid(_mediaid) = False Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, MediaResources.InvalidMediaIdText)
                End If

                Dim res = theMyriadMedia.DeleteItemAsync(_mediaid, Nothing, True).GetAwaiter.GetResult

                ExitMethod(THE_CMETHOD, $"result: {res.ToString}")
                ' DeleteItemAsync yields a Boolean, so a failed delete returns no explanatory
                ' text.
                Return New PerformResult(If(res, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.FailGeneralError))

            Case MediaCommandTypeEnum.ReadMediaItemFirstNote
                ' Parameters are station id, media id and note type.
                If parametersArray.Count <= 2 Then
                    ExitMethod(THE_CMETHOD, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailInvalidParameters, CommandResources.ParametersRequiredStationidMediaidNotetypeText)
                End If

                Dim _mediaid As Integer = Val(parametersArray(1))

                If theMyriadMedia.IsMediaIdValid(_mediaid) = False Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, MediaResources.InvalidMediaIdText)
                End If

                ' The item is read with its notes so GetFirstAvailableNote has them to search.
                ' Nothing here means the id passed validation but no item was found.
                Dim mediaItem = theMyriadMedia.ReadItem(_mediaid, stationid, MediaItemAdditionalInfoEnum.Notes, False, True)

                If mediaItem Is Nothing Then
                    ExitMethod(THE_CMETHOD, "failed, no media item")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, DatabaseResources.MediaItemNotFoundText)
                End If

                Dim type As NoteType.NotesTypeEnum = NoteType.NotesTypeEnum.FreeForm
                ' The note type name is matched ignoring case, and the parse result is not
                ' checked.
                [Enum].TryParse(parametersArray(2), True, type)

                ' The null-conditional gives Nothing when no note of that type is available at the
                ' current UTC time, and that Nothing is still returned as a Success value.
                Dim result = mediaItem.GetFirstAvailableNote(type, Date.UtcNow)?.Notes

                ExitMethod(THE_CMETHOD, $"result: {result}")
                Return New PerformResult(PerformResult.ResultEnum.Success, String.Empty, result)

            Case MediaCommandTypeEnum.WriteMediaItemFirstNote
                ' Four entries are needed: station id, media id, note type and note text.
                If parametersArray.Count <= 3 Then
                    ExitMethod(THE_CMETHOD, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailInvalidParameters, CommandResources.ParametersRequiredStationidMediaidNotetypeNotetextText)
                End If

                Dim _mediaid As Integer = Val(parametersArray(1))

                If theMyriadMedia.IsMediaIdValid(_mediaid) = False Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, MediaResources.InvalidMediaIdText)
                End If

                Dim mediaItem = theMyriadMedia.ReadItem(_mediaid, stationid, MediaItemAdditionalInfoEnum.Notes, False, True)

                If mediaItem Is Nothing Then
                    ExitMethod(THE_CMETHOD, "failed, no media item")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, DatabaseResources.MediaItemNotFoundText)
                End If

                ' A blank title is replaced with a resource default before the item is written
                ' back.
                If String.IsNullOrWhiteSpace(mediaItem.ItemTitle) Then
                    mediaItem.ItemTitle = CommandInfoResources.MediaWriteFirstNoteDefaultTitleText
                End If

                Dim type As NoteType.NotesTypeEnum = NoteType.NotesTypeEnum.FreeForm
                [Enum].TryParse(parametersArray(2), True, type)

                ' The existing first note of this type is removed, and new text is inserted at
                ' index 0 so it is the first one found next time. Blank text therefore deletes the
                ' note without adding a new one.
                Dim existingnote = mediaItem.GetFirstAvailableNote(type)
                If existingnote IsNot Nothing Then mediaItem.Notes.Remove(existingnote)

                Dim notes = parametersArray(3)

                If Not String.IsNullOrWhiteSpace(notes) Then
                    Dim mn As New MediaNote(notes, type)
                    mediaItem.Notes.Insert(0, mn)
                End If

                ' The whole item is written with its notes. Whatever WriteItem returns is passed
                ' back as the value, while the code is Success in every case.
                Dim result = theMyriadMedia.WriteItem(mediaItem, MediaItemAdditionalInfoEnum.Notes, MyriadMedia.WriteMediaItemFlags.None)
                ExitMethod(THE_CMETHOD, $"result: {result}")
                Return New PerformResult(PerformResult.ResultEnum.Success, String.Empty, result)

            Case MediaCommandTypeEnum.CopyMediaItem, MediaCommandTypeEnum.MoveMediaItem
                ' Parameters are station id, source media id and destination media id. Each id is
                ' validated separately, so the message names the one that is wrong.
                If parametersArray.Count <= 2 Then
                    ExitMethod(THE_CMETHOD, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailInvalidParameters, CommandResources.ParametersRequiredStationidSourcemediaidDestmediaidText)
                End If

                Dim sourceMediaid As Integer = Val(parametersArray(1))
                If theMyriadMedia.IsMediaIdValid(sourceMediaid) = False Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, CommandResources.InvalidSourcemediaidText)
                End If

                Dim destMediaid As Integer = Val(parametersArray(2))
                If theMyriadMedia.IsMediaIdValid(destMediaid) = False Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, CommandResources.InvalidDestmediaidText)
                End If

                Dim res As Boolean

                ' The outer case admits only these two verbs, so exactly one branch assigns res.
                Select Case theCommandType
                    Case MediaCommandTypeEnum.MoveMediaItem
                        res = theMyriadMedia.MoveItemAsync(sourceMediaid, destMediaid, Nothing, True).GetAwaiter.GetResult
                    Case MediaCommandTypeEnum.CopyMediaItem
                        res = theMyriadMedia.CopyItemAsync(sourceMediaid, destMediaid, Nothing, True).GetAwaiter.GetResult
                End Select

                ExitMethod(THE_CMETHOD, $"result: {res.ToString}")
                Return New PerformResult(If(res, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.FailGeneralError))

            Case MediaCommandTypeEnum.DefineMediaListNextItemToPlay
                ' Parameters are station id, list media id and a 1-based item number.
                If parametersArray.Count <= 2 Then
                    ExitMethod(THE_CMETHOD, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailInvalidParameters, CommandResources.ParametersRequiredStationidMediaIdItemNumberText)
                End If

                Dim mediaid As Integer = Val(parametersArray(1))
                If theMyriadMedia.IsMediaIdValid(mediaid) = False Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, MediaResources.InvalidMediaIdText)
                End If

                Dim mediaItem = theMyriadMedia.ReadItem(mediaid, True)

                If mediaItem Is Nothing Then
                    ExitMethod(THE_CMETHOD, "failed, no media item")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, DatabaseResources.MediaItemNotFoundText)
                End If

                Dim itemNumber As Integer = Val(parametersArray(2))

                ' The item number is 1-based against RelatedMediaItems: with five related items, 1
                ' to 5 pass and 0 or 6 fail. This range check runs before the rotating-list check.
                If Not IsInRange(itemNumber, 1, mediaItem.RelatedMediaItems.Count) Then
                    ExitMethod(THE_CMETHOD, "failed, invalid itemNumber")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, String.Format(CommandResources.MediaItemNumberMustBeFrom1To0Text, mediaItem.RelatedMediaItems.Count))
                End If

                If mediaItem.ContentType <> MediaContentTypesEnum.RotatingList Then
                    ExitMethod(THE_CMETHOD, "failed, media item is not a rotating list")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, CommandResources.MediaItemNotRotatingListText)
                End If

                ' The number is converted to a 0-based index for the write, so item number 3
                ' stores position 2.
                Dim result = theMyriadMedia.WriteMediaListItemNextToPlayAsync(mediaid, itemNumber - 1).GetAwaiter.GetResult

                ' On failure, FailOrExceptionMessage supplies the returned message text.
                If CommonMethods.IsSuccess(result) Then
                    ExitMethod(THE_CMETHOD, "success")
                    Return New PerformResult(PerformResult.ResultEnum.Success)
                End If

                Return New PerformResult(PerformResult.ResultEnum.FailGeneralError, result.FailOrExceptionMessage)

            Case MediaCommandTypeEnum.IsMediaItemInUseThisWorkstation, MediaCommandTypeEnum.IsMediaItemAvailableThisWorkstation
                If parametersArray.Count < 1 Then
                    ExitMethod(THE_CMETHOD, "failed, missing mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailInvalidParameters, CommandResources.ParametersRequiredMediaIdText)
                End If

                ' These workstation checks take the media id from the first parameter rather than
                ' the second.
                Dim mediaid As Integer = Val(parametersArray(0))
                If theMyriadMedia.IsMediaIdValid(mediaid) = False Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, MediaResources.InvalidMediaIdText)
                End If

                Dim result As Boolean

                ' The same id is passed as both ends of the range, so the query covers this single
                ' id. Nothing is treated as an invalid id.
                Dim r = theMyriadMedia.ReadIdsInUse(mediaid, mediaid, False, True)

                If r Is Nothing Then
                    ExitMethod(THE_CMETHOD, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.FailParameterInvalidMediaID, MediaResources.InvalidMediaIdText)
                End If

                ' Both verbs answer from the same count in opposite ways: one entry in use gives
                ' True for the in-use check and False for the availability check.
                Select Case theCommandType
                    Case MediaCommandTypeEnum.IsMediaItemInUseThisWorkstation
                        result = r.Count > 0
                    Case MediaCommandTypeEnum.IsMediaItemAvailableThisWorkstation
                        result = r.Count = 0
                End Select

                ExitMethod(THE_CMETHOD, $"result: {result.ToString}")
                Return New PerformResult(PerformResult.ResultEnum.Success, String.Empty, result)

            ' Reached by any verb not handled above, including one that failed to parse; the verb
            ' text is echoed back in the message.
            Case Else
                ExitMethod(THE_CMETHOD, "failed, unknown command")
                Return New PerformResult(PerformResult.ResultEnum.FailCommandUnknown, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

        End Select

    End Function

#End Region  'Methods

End Class
End Namespace

' Runs a media-item info view command: it checks the verb and parameters, takes the station id
' from the first parameter, then picks an action by verb on the application dispatcher. Most verbs
' open an info view with their own tab provider and title text. MediaEditor opens the editor
' without parameters, and PlayPause and PlayStop run a command state object. A case that yields no
' result is reported as success.
Option Explicit On

Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.UI

Namespace Commands
Partial Public Class Processor

    Inherits ProcessorBase

#Region "MediaItemInfoView"

    Public Overrides Function HandleMediaItemInfoViewCommand(ByVal objectVerb As String, ByVal parametersArray() As String) As PerformResult

        If (String.IsNullOrWhiteSpace(objectVerb)) Then
            Return New PerformResult(PerformResult.ResultEnum.NoVerbFailed, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
        End If

        Dim infoViewCommand As MediaItemInfoViewCommandTypeEnum = Nothing
        ' TryParse ignores case, so "disco" gives Disco, but it also accepts numeric text such as
        ' "99" that names no member, so IsDefined rejects those.
        If Not [Enum].TryParse(objectVerb, True, infoViewCommand) OrElse Not [Enum].IsDefined(GetType(MediaItemInfoViewCommandTypeEnum), infoViewCommand) Then
            Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
        End If

        ' All later steps read parametersArray(0), so at least one element is needed even for
        ' MediaEditor.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            Return New PerformResult(PerformResult.ResultEnum.NoParametersFailed, Localisation.My.Resources.GeneralResources.NoParametersText)
        End If

        ' The same first parameter is also used as the cart id further down.
        Dim stationId As String = GetStationId(parametersArray(0), False)

        ' Invoke runs the lambda on the dispatcher thread and blocks the caller until it returns
        ' its PerformResult, so the views are created on that thread.
        Dim invokeResult As PerformResult = My.Application.Dispatcher.Invoke(Of PerformResult)(
            Function()

                ' Initialise any stuff here for particular commands or sub commands.

                Dim cartId As String = Nothing

                ' all commands should have a cartid
                If infoViewCommand <> MediaItemInfoViewCommandTypeEnum.MediaEditor Then   ' MediaEditor sends a null cartId, so don't check
                    ' For MediaEditor, cartId stays Nothing.
                    cartId = parametersArray(0)
                End If


                ' Don't replicate this code - this process in meant for 1 of 3 commands only.

                Dim result As PerformResult?

                ' A verb with no Case here leaves result empty, which ends as CommandSuccessful.
                Select Case infoViewCommand

                    Case MediaItemInfoViewCommandTypeEnum.Disco
                        result = ShowMediaItemInfoView(stationId, cartId, UIProviderDiscoOptionTabs, Localisation.My.Resources.GeneralResources.DiscoListingText)

                    Case MediaItemInfoViewCommandTypeEnum.Poll
                        result = ShowMediaItemInfoView(stationId, cartId, UIProviderPollOptionTabs, Localisation.My.Resources.GeneralResources.PollsText)

                    Case MediaItemInfoViewCommandTypeEnum.Web
                        result = ShowMediaItemInfoView(stationId, cartId, UIProviderWebOptionTabs, Localisation.My.Resources.GeneralResources.WebsiteText)

                    Case MediaItemInfoViewCommandTypeEnum.Comments
                        result = ShowMediaItemInfoView(stationId, cartId, UIProviderCommentOptionTabs, Localisation.My.Resources.GeneralResources.CommentsText)

                    Case MediaItemInfoViewCommandTypeEnum.Properties
                        result = ShowMediaItemInfoView(stationId, cartId, Nothing, Localisation.My.Resources.MediaItemInfoResources.ItemPropertiesText)

                    Case MediaItemInfoViewCommandTypeEnum.MediaEditor
                        ' The lambda captures parametersArray, so clearing it here also clears the
                        ' method's own variable; the editor gets only the verb.
                        parametersArray = Nothing   ' don't pass the params on.
                        result = OpenSingleMediaEditorView(objectVerb, parametersArray)

                    Case MediaItemInfoViewCommandTypeEnum.Auditions
                        result = ShowMediaItemInfoView(stationId, cartId, UIProviderProgramAuditions, Localisation.My.Resources.AuditionsResources.ProgramAuditionsText)

                    Case MediaItemInfoViewCommandTypeEnum.PlayPause, MediaItemInfoViewCommandTypeEnum.PlayStop
                        ' CInt needs numeric text, so "3" gives 3 while non-numeric text throws
                        ' inside the dispatcher call.
                        Dim playCommand As New MediaItemInfoViewCommandState With {.StationId = CInt(stationId), .CommandType = infoViewCommand, .Verb = objectVerb}
                        result = playCommand.PerformCommand()

                End Select

                If result IsNot Nothing Then
                    Return result
                Else
                    Return New PerformResult(PerformResult.ResultEnum.CommandSuccessful)
                End If

            End Function)

        Return invokeResult

    End Function


#End Region     ' MediaItemInfoView

End Class
End Namespace

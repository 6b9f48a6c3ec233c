' Lets web API callers drive the first visible media preview view tile, either loading a media
' item into it or clearing it. A media item can be named by id or, when the id is 0, by external
' reference. Each call first bumps a counter on a single metrics watcher held by a private shared
' instance, because instances built for requests leave their own watcher unset. Each call then
' checks its inputs and the view, and runs the UI work through the dispatcher, waiting on a
' completion source for the outcome. Any failure comes back as a BooleanResult with a fail
' message.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.UI

Namespace Connections.Api
Public Class MediaPreviewController
    Inherits ApiController

#Region "Shared Metrics"

    ''' <summary>
    ''' Set only when the constructor is given True, so it stays Nothing on instances made with the
    ''' parameterless constructor; the endpoints read it through SharedInstance.
    ''' </summary>
    Friend SharedMetrics As ObjectWatcher

#End Region

#Region "Private shared instance"

    ''' <summary>
    ''' Built once with True so that its watcher exists, giving one set of request counts however
    ''' many controller instances are created.
    ''' </summary>
    Private Shared ReadOnly SharedInstance As New MediaPreviewController(True)

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Leaves SharedMetrics as Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(isSharedInstance As Boolean)
        MyBase.New

        If isSharedInstance Then
            SharedMetrics = New ObjectWatcher(Me, True, True)
        End If
    End Sub

#End Region

#Region "REST API Methods"

    ''' <summary>
    ''' Requires write permission, granted by API key or user token. A nonzero mediaId wins
    ''' outright: with mediaId 5 and any extRef, 5 is used; with mediaId 0 and extRef set, the id
    ''' comes from the reference lookup.
    ''' </summary>
    <HttpPostAttribute>
    <AuthorizeAttribute>
    <AuthorizeByApiKeyAttribute(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function OpenMediaItem(Optional mediaId As Integer = 0, Optional extRef As String = Nothing) As Task(Of BooleanResult)

        ___BRDebug.EnterMethod2(DebugMode.Normal, String.Format("MediaId: {0}, ExtRef: {1}", mediaId, extRef), "OpenMediaItem", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\OpenAPI\MediaPreviewController.vb", 40)

        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(OpenMediaItem))

        Dim db = My.Application.MyriadDatabase
        ' VB compares Nothing as an empty string, so an omitted extRef makes this test false and
        ' no lookup is made.
        If mediaId = 0 AndAlso extRef > "" Then
            mediaId = db.Media.FindMediaIdByExternalReference(extRef, True)
        End If
        ' Checked after the lookup so that an id from either source is validated the same way; a
        ' call with neither argument reaches here with 0.
        If Not db.IsMediaIdValid(mediaId) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No Media ID supplied, or external reference could not be resolved", "OpenMediaItem", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\OpenAPI\MediaPreviewController.vb", 52)
            Return New BooleanResult With {.FailMessage = Global.GaldeLio.MyriadPlayout6.My.Resources.PlayoutStringResources.NoMediaIdSuppliedOrExternalReferenceCouldNotBeResolvedText}
        End If

        ' Only the first tile of this type is used. The null-conditional means a missing
        ' application gives Nothing and the same failure as having no view.
        Dim view = My.Application?.GetFirstViewTileOfType(Of MediaPreviewView)()
        If view Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "There are no Media Preview Views currently visible", "OpenMediaItem", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\OpenAPI\MediaPreviewController.vb", 60)
            Return New BooleanResult With {.FailMessage = "There are no Media Preview Views currently visible"}
        End If

        ' Read only to confirm the item exists before any UI work; the view is later given the id.
        Dim itemResult = Await db.Media.ReadEntireItemAsync(mediaId)
        If itemResult Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Media item could not be found in the database", "OpenMediaItem", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\OpenAPI\MediaPreviewController.vb", 67)
            Return New BooleanResult With {.FailMessage = Global.GaldeLio.MyriadPlayout6.My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText}
        End If

        Try

            Dim ok As Boolean
            ' The view is a WPF element, so the open runs through the dispatcher. Its result comes
            ' back through the completion source, which is awaited before ok is read.
            Dim openDone As New TaskCompletionSource(Of Boolean)()
            Await DispatchService.InvokeAsyncFn(Async Sub()
                                                    Try
                                                        openDone.SetResult(Await view.OpenMediaAsync(mediaId))
                                                    Catch openEx As Exception
                                                        ' Passing the exception on makes the await on
                                                        ' openDone.Task rethrow it, so a failure inside the
                                                        ' view reaches the Catch below.
                                                        openDone.SetException(openEx)
                                                    End Try
                                                End Sub)
            ok = Await openDone.Task
            Return New BooleanResult(ok)

        Catch ex As Exception

            ' The text returned by ReportError becomes the fail message, sent back together with
            ' the exception.
            Dim message = ___BRDebug.ReportError(String.Format("opening the media item in the Preview View {0}", mediaId), ex, True, True)
            Return New BooleanResult(message, ex)

        Finally
            ' Writes the exit trace for both outcomes of the Try; the early returns above write
            ' their own.
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "OpenMediaItem", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\OpenAPI\MediaPreviewController.vb", 84)
        End Try

    End Function

    ''' <summary>
    ''' Needs the same permission as opening, but touches no database; it only needs a visible
    ''' preview view.
    ''' </summary>
    <HttpPostAttribute>
    <AuthorizeAttribute>
    <AuthorizeByApiKeyAttribute(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function ClearMediaPreview() As Task(Of BooleanResult)

        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ClearMediaPreview", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\OpenAPI\MediaPreviewController.vb", 94)

        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(ClearMediaPreview))

        Dim view = My.Application?.GetFirstViewTileOfType(Of MediaPreviewView)()
        If view Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "There are no Media Preview Views currently visible", "ClearMediaPreview", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\OpenAPI\MediaPreviewController.vb", 100)
            Return New BooleanResult With {.FailMessage = "There are no Media Preview Views currently visible"}
        End If

        Try

            ' Same pattern as opening; the Boolean value is always True and only marks that the
            ' clear finished.
            Dim clearDone As New TaskCompletionSource(Of Boolean)()
            Await DispatchService.InvokeAsyncFn(Async Sub()
                                                    Try
                                                        Await view.ClearDetailsAsync(True)
                                                        clearDone.SetResult(True)
                                                    Catch clearEx As Exception
                                                        clearDone.SetException(clearEx)
                                                    End Try
                                                End Sub)
            Await clearDone.Task
            ' Reached only when the awaited task did not rethrow an error from the clear.
            Return New BooleanResult(True)

        Catch ex As Exception

            Dim message = ___BRDebug.ReportError("clearing the Media Preview View", ex, True, True)
            Return New BooleanResult(message, ex)

        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ClearMediaPreview", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\OpenAPI\MediaPreviewController.vb", 111)
        End Try

    End Function

#End Region

End Class
End Namespace

Imports GaldeLio.MyriadDatabaseCore6

Partial Public Class HtmlDisplayView
    ''' <summary>
    ''' A page's myriad://Media/... link: Media/EditMediaItem?mediaid=n opens that media item in the
    ''' program's editor.
    ''' </summary>
    Private Function ProcessMediaAppLinkAsync(args As HtmlViewNavigationArgs) As Task
        If args.Url.Equals("Media/EditMediaItem", StringComparison.InvariantCultureIgnoreCase) Then
            _MetricsWatcher.IncrementCounterValue("appLinkCount", "Media-EditMediaItem")
            AppCallback?.EditItem(Me, New IViewTileEditable.EditMediaIdEventArgs(CInt(Val(args.Parameters("mediaid")))))
        End If
        Return Task.CompletedTask
    End Function
End Class

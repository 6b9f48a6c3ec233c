Imports GaldeLio.MyriadMediaEngineCore6

''' <summary>The program's reports: opening what a report's row names.</summary>
Public Class ReportManagement
    ''' <summary>A report's row was opened: a media item (or its id) shows its information window.</summary>
    Public Shared Async Function OpenReportItemHandlerAsync(sender As Object, reportItem As Object) As Task
        Dim item = TryCast(reportItem, MediaItem)
        If item Is Nothing AndAlso TypeOf reportItem Is Integer Then item = My.Application.MyriadDatabase?.Media.ReadItem(CInt(reportItem), True)
        If item Is Nothing Then Return
        Await DesktopAppShared.ShowMediaItemInformationAsync(Window.GetWindow(TryCast(sender, DependencyObject)), Math.Max(My.Application.GetFirstActiveStationId, 0), item)
    End Function
End Class

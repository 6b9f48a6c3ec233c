Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>One row of the sync report.</summary>
    Public Class MediaSyncReportItem
        Public Property MediaId As Integer
        Public Property Status As String
        Public Property Icon As Object
    End Class
End Namespace

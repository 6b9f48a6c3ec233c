Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A list of log items, as read from a station's log or sent as now playing.</summary>
    Public Class LogItems
        Inherits List(Of LogItem)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of LogItem))
            AddItems(items)
        End Sub

        Public Sub AddItems(items As IEnumerable(Of LogItem))
            If items IsNot Nothing Then AddRange(items)
        End Sub
    End Class
End Namespace

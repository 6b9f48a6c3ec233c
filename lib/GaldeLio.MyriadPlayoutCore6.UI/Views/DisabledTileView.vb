Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The tile shown in place of one that is unknown or not allowed: it says so.</summary>
    Public Class DisabledTileView
        Inherits ViewTileBase

        Public Property DisabledCaption As String = "This tile is not available"

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Return {DisabledCaption}
        End Function
    End Class
End Namespace

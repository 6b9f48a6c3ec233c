Namespace GaldeLio.MyriadCore6.Splits
    ''' <summary>One split group a split manager reports and a studio stores.</summary>
    Public Class SplitGroup
        Public Property GroupId As Integer
        Public Property Name As String = ""
    End Class
End Namespace

Namespace GaldeLio.MyriadCore6.Splits
    ''' <summary>One split group a split manager reports and a studio stores.</summary>
    Public Class SplitGroup
    End Class
End Namespace

Namespace GaldeLio.MyriadCore6.Splits
    ''' <summary>Consecutive split group ids, from FirstGroupId to LastGroupId.</summary>
    Public Class SplitGroupRange
        Public Property FirstGroupId As Integer
        Public Property LastGroupId As Integer
    End Class
End Namespace

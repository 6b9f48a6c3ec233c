Namespace GaldeLio.Common6
    Partial Public Class BooleanResult
        ''' <summary>True when the outcome is True.</summary>
        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Result
            End Get
        End Property
    End Class
End Namespace

Namespace GaldeLio.Common6
    Partial Public Class BooleanResult
        ''' <summary>
        ''' Each get builds a new instance, so a change to one never reaches another caller.
        ''' </summary>
        Public Shared ReadOnly Property FalseResult As BooleanResult
            Get
                Return New BooleanResult(False)
            End Get
        End Property
    End Class
End Namespace

Namespace GaldeLio.Common6
    ''' <summary>Small helpers the commands share.</summary>
    Public NotInheritable Class CommonMethods
        Private Sub New()
        End Sub

        ''' <summary>Whether an operation went well: a result that is there and True.</summary>
        Public Shared Function IsSuccess(result As BooleanResult) As Boolean
            Return result IsNot Nothing AndAlso result.Result
        End Function
    End Class
End Namespace

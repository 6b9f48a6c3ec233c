Namespace GaldeLio.Common6
    ''' <summary>Small helpers the commands share.</summary>
    Public NotInheritable Class CommonMethods
        Private Sub New()
        End Sub

        ''' <summary>Whether a write that answers True or False went well.</summary>
        Public Shared Function IsSuccess(result As Boolean) As Boolean
            Return result
        End Function
    End Class
End Namespace

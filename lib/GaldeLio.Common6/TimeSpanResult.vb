Namespace GaldeLio.Common6
    ''' <summary>A TimeSpan outcome, or why there is none.</summary>
    Public Class TimeSpanResult
        Inherits ObjectResult(Of TimeSpan)

        Public Sub New(value As TimeSpan)
            MyBase.New(value)
        End Sub
    End Class
End Namespace

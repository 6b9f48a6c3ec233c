Namespace GaldeLio.Common6
    Partial Public Class ObjectResult(Of T)
        ''' <summary>No value: the reported message and the exception that caused it.</summary>
        Public Sub New(failMessage As String, ex As Exception)
            MyBase.New(ex)
            Me.FailMessage = failMessage
        End Sub
    End Class
End Namespace

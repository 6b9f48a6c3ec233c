Namespace GaldeLio.Common6
    ''' <summary>A Double outcome.</summary>
    Public Class DoubleResult
        Inherits VoidResult

        Public Property Result As Double

        Public Sub New()
        End Sub

        Public Sub New(result As Double, Optional failMessage As String = Nothing)
            MyBase.New(failMessage)
            Me.Result = result
        End Sub

        Public Sub New(failMessage As String, ex As Exception)
            MyBase.New(ex)
            Me.FailMessage = failMessage
        End Sub
    End Class

    Partial Public Class BooleanResult
        ''' <summary>True when the outcome is True.</summary>
        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Result
            End Get
        End Property
    End Class
End Namespace

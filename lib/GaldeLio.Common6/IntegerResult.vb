Namespace GaldeLio.Common6
    ''' <summary>An Integer outcome.</summary>
    Public Class IntegerResult
        Inherits VoidResult

        ''' <summary>
        ''' Result is stored even when a failMessage is given.
        ''' </summary>
        Public Property Result As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The fail message goes to VoidResult, while the number is kept as well.
        ''' </summary>
        Public Sub New(result As Integer, Optional failMessage As String = Nothing)
            MyBase.New(failMessage)
            Me.Result = result
        End Sub

        ''' <summary>
        ''' On this path Result stays 0.
        ''' </summary>
        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub
    End Class
End Namespace

Namespace GaldeLio.Common6
    ''' <summary>A Double outcome, or why there is none.</summary>
    Public Class DoubleResult
        Inherits ObjectResult(Of Double)

        ''' <summary>
        ''' No value and no failure are set here, so the base class's defaults stand.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub

        ''' <summary>
        ''' FailMessage is set after the base constructor has run, so this text is what FailMessage
        ''' finally holds.
        ''' </summary>
        Public Sub New(failMessage As String, ex As Exception)
            MyBase.New(ex)
            Me.FailMessage = failMessage
        End Sub
    End Class
End Namespace

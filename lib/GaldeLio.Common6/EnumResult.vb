Namespace GaldeLio.Common6
    ''' <summary>An enum outcome.</summary>
    Public Class EnumResult(Of T As Structure)
        Inherits VoidResult

        ''' <summary>
        ''' The Structure constraint admits any value type, not just enums.
        ''' </summary>
        Public Property Result As T

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Result is stored even when failMessage is given, so a value can come with a failure
        ''' text.
        ''' </summary>
        Public Sub New(result As T, Optional failMessage As String = Nothing)
            MyBase.New(failMessage)
            Me.Result = result
        End Sub

        ''' <summary>
        ''' On this path Result stays Default(T), the zero value.
        ''' </summary>
        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub
    End Class
End Namespace

Namespace GaldeLio.Common6
    ''' <summary>
    ''' The outcome of an operation: a failure message, or the exception that ended it.
    ''' </summary>
    Public Class VoidResult
        Public Property FailMessage As String
        Public Property Exception As Exception

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A message that is Nothing or empty counts as no failure message in
        ''' FailOrExceptionMessage.
        ''' </summary>
        Public Sub New(failMessage As String)
            Me.FailMessage = failMessage
        End Sub

        Public Sub New(ex As Exception)
            Exception = ex
        End Sub

        Public ReadOnly Property FailOrExceptionMessage As String
            Get
                ' A non-empty FailMessage is preferred; otherwise the exception's message is used,
                ' or Nothing when there is no exception either. For example, FailMessage "" with
                ' an exception whose message is "Timeout" gives "Timeout".
                Return If(String.IsNullOrEmpty(FailMessage), Exception?.Message, FailMessage)
            End Get
        End Property
    End Class

    ''' <summary>A Boolean outcome.</summary>
    Public Class BooleanResult
        Inherits VoidResult

        Public Property Result As Boolean

        ''' <summary>
        ''' A new instance is made on every read, so a caller that changes the one it got can't
        ''' affect other callers.
        ''' </summary>
        Public Shared ReadOnly Property TrueResult As BooleanResult
            Get
                Return New BooleanResult(True)
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' failMessage defaults to Nothing, so BooleanResult(False) has no message and
        ''' FailOrExceptionMessage gives Nothing.
        ''' </summary>
        Public Sub New(result As Boolean, Optional failMessage As String = Nothing)
            MyBase.New(failMessage)
            Me.Result = result
        End Sub

        Public Sub New(result As Boolean, ex As Exception)
            MyBase.New(ex)
            Me.Result = result
        End Sub

        ''' <summary>
        ''' Result stays False, its default.
        ''' </summary>
        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub
    End Class

    ''' <summary>A value, or why there is none.</summary>
    Partial Public Class ObjectResult(Of T)
        Inherits VoidResult

        ''' <summary>
        ''' Nothing here links Result to FailMessage or Exception, so a value and a message can be
        ''' held together.
        ''' </summary>
        Public Property Result As T

        Public Sub New()
        End Sub

        Public Sub New(value As T, Optional failMessage As String = Nothing)
            MyBase.New(failMessage)
            Result = value
        End Sub

        ''' <summary>
        ''' Result is left at T's default: Nothing for reference types, zero for numbers.
        ''' </summary>
        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub
    End Class

    ''' <summary>A text value, or why there is none.</summary>
    Public Class StringResult
        Inherits ObjectResult(Of String)

        Public Sub New()
        End Sub

        Public Sub New(value As String, Optional failMessage As String = Nothing)
            MyBase.New(value, failMessage)
        End Sub
    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Commands
    ''' <summary>
    ''' Runs one command text for a processor and reports its progress: its status goes from
    ''' NotExecuted through Executing to Completed, and its result is set by then.
    ''' </summary>
    Public MustInherit Class ExecutionerBase

        Public Enum StatusEnum
            NotExecuted
            Executing
            busy = Executing
            Completed
            Complete = Completed
        End Enum

        Public Class StatusEventArgs
            Inherits EventArgs

            Public ReadOnly Property Status As StatusEnum

            Public Sub New(status As StatusEnum)
                Me.Status = status
            End Sub
        End Class

        Public Event StatusChanged(sender As ExecutionerBase, e As StatusEventArgs)

        Private ReadOnly _Completed As New TaskCompletionSource(Of PerformResult)

        Public Overridable Property Processor As ProcessorBase

        Public Property Result As PerformResult

        Private _Status As StatusEnum = StatusEnum.NotExecuted
        Public Property Status As StatusEnum
            Get
                Return _Status
            End Get
            Set(value As StatusEnum)
                If _Status = value Then Return
                _Status = value
                RaiseEvent StatusChanged(Me, New StatusEventArgs(value))
                If value = StatusEnum.Completed Then _Completed.TrySetResult(Result)
            End Set
        End Property

        ''' <summary>Runs the command text to its end and gives its result.</summary>
        Public Async Function Execute(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer) As Task(Of PerformResult)
            Status = StatusEnum.Executing
            Try
                Result = Await PerformCommandInternalAsync(commandText, commandCaption, source, sourceReference, True)
            Catch ex As Exception
                Result = New PerformResult(PerformResult.ResultEnum.fail, ex.Message) With {.CommandText = commandText}
            End Try
            Status = StatusEnum.Completed
            Return Result
        End Function

        ''' <summary>Completes with the result once the status is Completed.</summary>
        Public Function WaitUntilCompletedAsync() As Task(Of PerformResult)
            Return _Completed.Task
        End Function

        Public MustOverride Function PerformCommandInternalAsync(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer, setFinalResult As Boolean) As Task(Of PerformResult)

    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Commands
    Partial Public Structure PerformResult
        ''' <summary>A command that went well, with no message and no value.</summary>
        Public Shared ReadOnly Property SuccessResult As PerformResult
            Get
                Return New PerformResult(ResultEnum.ok)
            End Get
        End Property
    End Structure
End Namespace

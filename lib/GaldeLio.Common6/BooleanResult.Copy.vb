Namespace GaldeLio.Common6
    Partial Public Class BooleanResult
        ''' <summary>The same outcome as another result, passed on.</summary>
        Public Sub New(other As BooleanResult)
            MyBase.New(other?.FailMessage)
            Exception = other?.Exception
            Result = If(other?.Result, False)
        End Sub
    End Class
End Namespace

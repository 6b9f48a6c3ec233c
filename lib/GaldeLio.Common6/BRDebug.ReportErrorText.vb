Namespace GaldeLio.Common6
    Partial Public Module ___BRDebug
        ''' <summary>
        ''' Reports a failure whose cause is only known as a message (e.g. from a remote service); an
        ''' exception, or Nothing, goes to the overload that takes one.
        ''' </summary>
        Public Function ReportError(text As String, message As Object, silentMode As Boolean) As String
            Return ReportError(Nothing, text, CStr(message), silentMode)
        End Function
    End Module
End Namespace

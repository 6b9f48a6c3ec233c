Namespace GaldeLio.Common6
    Partial Public Module ___BRDebug
        ''' <summary>Reports an error whose cause is a message (a failed result) rather than an exception.</summary>
        Public Function ReportError(owner As Object, text As String, message As String, silentMode As Boolean) As String
            Return ReportError(owner, text, New Exception(message), silentMode)
        End Function
    End Module
End Namespace

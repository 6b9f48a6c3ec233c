Namespace Driver
    ''' <summary>Questions the program asks the user from any thread.</summary>
    Public Interface IDialogService
        ''' <summary>Asks message (Yes, and No when showNo); it closes unanswered after timeoutMilliseconds (0 waits).</summary>
        Function GetUserConfirmation(message As String, title As String, defaultYes As Boolean, showNo As Boolean, timeoutMilliseconds As Integer, topMost As Boolean) As UserConfirmationResult
    End Interface
End Namespace

Namespace Driver
    ''' <summary>The user's answer to a confirmation: None when the question closed unanswered (or timed out).</summary>
    Public Enum UserConfirmationResult
        None
        Yes
        No
    End Enum
End Namespace

Namespace GaldeLio
    Partial Public Class Debug
        ''' <summary>What ___BRDebug.EnterMethod(text) returns and ___BRDebug.ExitMethod(token) takes: the method's text and when it began.</summary>
        Public Class MethodTokenType
            Public Property Text As String
            Public Property StartedUtc As Date = Date.UtcNow
        End Class
    End Class
End Namespace

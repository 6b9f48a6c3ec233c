Namespace GaldeLio.Common6
    ''' <summary>The debug log by the name BRDebug (see ___BRDebug).</summary>
    Public NotInheritable Class BRDebug
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DebugEnabled As Boolean
            Get
                Return ___BRDebug.DebugEnabled
            End Get
        End Property

        Public Shared Function EnterMethod(text As String) As Debug.MethodTokenType
            ___BRDebug.Append("> " & text)
            Return New Debug.MethodTokenType With {.Text = text}
        End Function

        Public Shared Sub ExitMethod(token As Debug.MethodTokenType)
            ___BRDebug.Append($"< {token?.Text} ({(Date.UtcNow - If(token?.StartedUtc, Date.UtcNow)).TotalMilliseconds:0} ms)")
        End Sub

        Public Shared Sub ExitMethod2(mode As DebugMode, Optional message As String = Nothing, <Runtime.CompilerServices.CallerMemberName> Optional method As String = "", <Runtime.CompilerServices.CallerFilePath> Optional file As String = "", <Runtime.CompilerServices.CallerLineNumber> Optional line As Integer = 0)
            ___BRDebug.ExitMethod2(mode, message, method, file, line)
        End Sub

        Public Shared Function ReportError(text As String, ex As Exception, Optional silentMode As Boolean = False, Optional logOnly As Boolean = False) As String
            Return ___BRDebug.ReportError(text, ex, silentMode, logOnly)
        End Function
    End Class
End Namespace

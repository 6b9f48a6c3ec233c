Namespace GaldeLio.Common6
    ''' <summary>
    ''' Method entry and exit lines written with the Trace kind, and lines given an indent.
    ''' </summary>
    Partial Public Module ___BRDebug
        ''' <summary>Writes the entry line; disposing the result (Using) writes the exit line.</summary>
        Public Function EnterMethod() As IDisposable
            Return New DebugMethod(DebugMode.Trace, "", "", "")
        End Function

        Public Sub EnterMethod(message As String, ParamArray args() As Object)
            EnterMethod2(DebugMode.Trace, If(args.Length = 0, message, String.Format(message, args)), "", "", 0)
        End Sub

        Public Sub EnterMethod(mode As DebugMode, message As String)
            EnterMethod2(mode, message, "", "", 0)
        End Sub

        ''' <summary>Writes the entry line and returns what ExitMethod(token) takes to log the time spent.</summary>
        Public Function EnterMethod(text As String) As Debug.MethodTokenType
            EnterMethod2(DebugMode.Trace, text, "", "", 0)
            Return New Debug.MethodTokenType With {.Text = text}
        End Function

        Public Sub ExitMethod(token As Debug.MethodTokenType)
            ExitMethod2(DebugMode.Trace, $"{token?.Text} ({(Date.UtcNow - If(token?.StartedUtc, Date.UtcNow)).TotalMilliseconds:0} ms)", "", "", 0)
        End Sub

        Public Sub ExitMethod(Optional message As String = "")
            ExitMethod2(DebugMode.Trace, message, "", "", 0)
        End Sub

        Public Sub ExitMethod(mode As DebugMode, message As String)
            ExitMethod2(mode, message, "", "", 0)
        End Sub

        Public Sub Append(message As String, Optional mode As DebugMode = DebugMode.Standard, Optional indent As DebugIndent = DebugIndent.None)
            Append(message, mode)
        End Sub
    End Module
End Namespace

Namespace GaldeLio.Common6
    Partial Public Module ___BRDebug
        ''' <summary>Writes the line when its kind of entry is switched on.</summary>
        Public Sub Append2(Optional mode As DebugMode = DebugMode.Debug, Optional message As String = "")
            ' With any debug level on, every kind of entry is written; otherwise only kinds
            ' switched on by themselves are written.
            If DebugEnabled OrElse IsDebugModeEnabled(mode) Then Append(message)
        End Sub

        ''' <summary>Writes the exception, with its stack, to the debug log.</summary>
        Public Sub AppendException(ex As Exception)
            ' Nothing is ignored; ToString includes inner exceptions and the stack.
            If ex IsNot Nothing Then Append("EXCEPTION " & ex.ToString)
        End Sub

        Public Sub AppendException2(ex As Exception)
            AppendException(ex)
        End Sub

        Public Sub DebugMessage(message As String)
            Append2(DebugMode.Debug, message)
        End Sub

        Public Sub DebugMessageEnter(methodName As String, Optional message As String = "")
            ' The ">" and "<" prefixes mark entry and exit, as in EnterMethod2 and ExitMethod2.
            Append2(DebugMode.Debug, $"> {methodName} {message}")
        End Sub

        Public Sub DebugMessageExit(methodName As String, Optional message As String = "")
            Append2(DebugMode.Debug, $"< {methodName} {message}")
        End Sub

        Public Function DebugMessageReportError(text As String, ex As Exception, silentMode As Boolean) As String
            ' Returns whatever ReportError returns for the text.
            Return ReportError(text, ex, silentMode)
        End Function
    End Module
End Namespace

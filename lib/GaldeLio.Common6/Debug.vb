Imports GaldeLio.Common6
Imports System.Runtime.CompilerServices

Namespace GaldeLio
    ''' <summary>
    ''' The debug log as code in the GaldeLio namespaces names it: Debug.EnterMethod, ExitMethod,
    ''' ReportError and Append write to the GaldeLio debug log (___BRDebug); Print, WriteLine and
    ''' Assert go on to System.Diagnostics.Debug.
    ''' </summary>
    Public NotInheritable Class Debug
        ''' <summary>
        ''' Only shared members are used, so the private constructor keeps the class from being
        ''' created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The caller attributes fill in method, file and line, so a caller passes at most a
        ''' message. EnterMethod logs at DebugMode.Trace, exactly as EnterMethodTrace does.
        ''' </summary>
        Public Shared Sub EnterMethod(Optional message As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            ___BRDebug.EnterMethod2(DebugMode.Trace, message, method, file, line)
        End Sub

        ''' <summary>
        ''' ExitMethod takes the same caller details as EnterMethod, so an exit logged from a method
        ''' carries the same method name and file as its entry.
        ''' </summary>
        Public Shared Sub ExitMethod(Optional message As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            ___BRDebug.ExitMethod2(DebugMode.Trace, message, method, file, line)
        End Sub

        Public Shared Sub EnterMethodTrace(Optional message As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            ___BRDebug.EnterMethod2(DebugMode.Trace, message, method, file, line)
        End Sub

        Public Shared Sub ExitMethodTrace(Optional message As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            ___BRDebug.ExitMethod2(DebugMode.Trace, message, method, file, line)
        End Sub

        ''' <summary>
        ''' Append passes no mode, unlike DebugLog2.Append, which passes DebugMode.Trace.
        ''' </summary>
        Public Shared Sub Append(message As String)
            ___BRDebug.Append(message)
        End Sub

        ''' <summary>
        ''' The text ___BRDebug.ReportError returns is handed back unchanged. silentMode and logOnly
        ''' pass straight through.
        ''' </summary>
        Public Shared Function ReportError(text As String, ex As Exception, Optional silentMode As Boolean = False, Optional logOnly As Boolean = False) As String
            Return ___BRDebug.ReportError(text, ex, silentMode, logOnly)
        End Function

        ''' <summary>
        ''' System.Diagnostics.Debug's methods are conditional on DEBUG, so these three do anything
        ''' only when this library itself is built with DEBUG defined. The caller's own build
        ''' settings don't matter.
        ''' </summary>
        Public Shared Sub Print(message As String)
            System.Diagnostics.Debug.Print(message)
        End Sub

        Public Shared Sub WriteLine(message As String)
            System.Diagnostics.Debug.WriteLine(message)
        End Sub

        Public Shared Sub Assert(condition As Boolean)
            System.Diagnostics.Debug.Assert(condition)
        End Sub
    End Class
End Namespace

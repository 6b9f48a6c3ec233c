Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    ''' <summary>
    ''' The command processor's trace lines: entry and exit by level, a formatted exit line, and a
    ''' plain line.
    ''' </summary>
    Partial Public Module ___BRDebug
        ''' <summary>The kinds every part's own debug kinds add to; none here.</summary>
        Public Const Debug2ModeGlobal As DebugMode = DebugMode.Off

        Public Sub ExitMethod(message As String, ParamArray args() As Object)
            ExitMethod(If(args.Length = 0, message, String.Format(message, args)))
        End Sub

        Public Sub TraceIn(level As Integer, message As String, <CallerMemberName> Optional method As String = "")
            EnterMethod2(DebugMode.Trace, $"[{level}] {message}", method, "", 0)
        End Sub

        Public Sub TraceOut(level As Integer, message As String, <CallerMemberName> Optional method As String = "")
            ExitMethod2(DebugMode.Trace, $"[{level}] {message}", method, "", 0)
        End Sub

        Public Sub DebugWriteMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            EnterMethod2(DebugMode.Trace, message, method, "", 0)
        End Sub

        Public Sub DebugWriteExit(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            ExitMethod2(DebugMode.Trace, message, method, "", 0)
        End Sub

        Public Sub WriteLine(message As String)
            Append(message, DebugMode.Trace)
        End Sub
    End Module
End Namespace

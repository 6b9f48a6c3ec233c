Namespace GaldeLio.Common6
    ''' <summary>
    ''' Method entry and exit lines written with the Trace kind, and lines given an indent.
    ''' </summary>
    Partial Public Module ___BRDebug
        Public Sub EnterMethod()
            EnterMethod2(DebugMode.Trace, "", "", "", 0)
        End Sub

        Public Sub EnterMethod(message As String, ParamArray args() As Object)
            EnterMethod2(DebugMode.Trace, If(args.Length = 0, message, String.Format(message, args)), "", "", 0)
        End Sub

        Public Sub EnterMethod(mode As DebugMode, message As String)
            EnterMethod2(mode, message, "", "", 0)
        End Sub

        Public Sub ExitMethod(Optional message As String = "")
            ExitMethod2(DebugMode.Trace, message, "", "", 0)
        End Sub

        Public Sub ExitMethod(mode As DebugMode, message As String)
            ExitMethod2(mode, message, "", "", 0)
        End Sub

        Public Sub Append(message As String, mode As DebugMode, indent As DebugIndent)
            Append(message, mode)
        End Sub
    End Module
End Namespace

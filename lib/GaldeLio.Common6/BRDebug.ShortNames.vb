Namespace GaldeLio.Common6
    ''' <summary>The short trace calls the playout program's files make: a line, method entry and exit (Trace kind).</summary>
    Partial Public Module ___BRDebug
        Public Sub DLog(Optional message As String = "")
            ' The line is written only when the Trace kind has been switched on through
            ' EnableDebugMode; otherwise it is dropped.
            Append(message, DebugMode.Trace)
        End Sub

        Public Sub DebugMethod(Optional message As String = "")
            EnterMethod2(DebugMode.Trace, message, "", "", 0)
        End Sub

        Public Sub DebugAppend(message As String)
            Append(message, DebugMode.Trace)
        End Sub

        Public Sub DebugEnterMethod(Optional message As String = "")
            EnterMethod2(DebugMode.Trace, message, "", "", 0)
        End Sub

        Public Sub DebugEnterFunction(Optional message As String = "")
            EnterMethod2(DebugMode.Trace, message, "", "", 0)
        End Sub

        Public Sub Debug_ExitMethod(Optional message As String = "")
            ' Exit lines carry the same empty location, so the message "done" gives "< .:0 done".
            ExitMethod2(DebugMode.Trace, message, "", "", 0)
        End Sub

        Public Sub DebugExitMethod(Optional message As String = "")
            ExitMethod2(DebugMode.Trace, message, "", "", 0)
        End Sub

        Public Sub DebugExitFunction(Optional message As String = "")
            ExitMethod2(DebugMode.Trace, message, "", "", 0)
        End Sub
    End Module
End Namespace

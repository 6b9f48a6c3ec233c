Namespace GaldeLio.Common6
    Partial Public Module ___BRDebug
        ''' <summary>A trace line of the given level for a method, as "method: message".</summary>
        Public Sub DebugMessage(level As TraceLevel, Optional message As String = "", Optional method As String = "")
            Append($"{method}: {message}", If(level = TraceLevel.Verbose, DebugMode.Debug, DebugMode.Standard))
        End Sub
    End Module
End Namespace

Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    ''' <summary>Trace lines for a method's entry, exit and what happens between, under the calling method's name.</summary>
    Public NotInheritable Class DebugLog2
        Public Shared Sub Enter(<CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "")
            ___BRDebug.EnterMethod2(DebugMode.Trace, "", method, file)
        End Sub

        Public Shared Sub [Exit](Optional message As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "")
            ___BRDebug.ExitMethod2(DebugMode.Trace, message, method, file)
        End Sub

        Public Shared Sub Append(message As String)
            ___BRDebug.Append(message, DebugMode.Trace)
        End Sub
    End Class
End Namespace

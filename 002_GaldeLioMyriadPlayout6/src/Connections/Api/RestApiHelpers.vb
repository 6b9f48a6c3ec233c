Imports System.Runtime.CompilerServices
Imports System.Web.Http
Imports GaldeLio.Common6

Namespace Connections.Api
    ''' <summary>Trace lines for a REST action: where it starts, and the result it returns.</summary>
    Public Module RestApiHelpers
        <Extension>
        Public Sub LogEnterMethod(controller As ApiController)
            ' An empty format gives a bare line such as "SystemController enter ".
            LogEnterMethod(controller, "")
        End Sub

        <Extension>
        Public Sub LogEnterMethod(controller As ApiController, format As String, ParamArray args() As Object)
            ' String.Format fills format from args, so any placeholder without a matching arg
            ' throws FormatException. The line is appended under DebugMode.Connections.
            ___BRDebug.Append($"{controller.GetType.Name} enter {String.Format(format, args)}", DebugMode.Connections)
        End Sub

        <Extension>
        Public Sub LogExitMethodResult(controller As ApiController, format As String, ParamArray args() As Object)
            ' Exit lines use the same shape as enter lines, so the two can be paired by controller
            ' name.
            ___BRDebug.Append($"{controller.GetType.Name} exit {String.Format(format, args)}", DebugMode.Connections)
        End Sub
    End Module
End Namespace

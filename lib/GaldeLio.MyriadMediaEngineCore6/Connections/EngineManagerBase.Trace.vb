Imports GaldeLio.Common6

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
    Partial Public MustInherit Class EngineManagerBase(Of TCallback As Class)
        ''' <summary>Trace: a hub call starts, with its arguments.</summary>
        Protected Sub Enter()
            Enter("")
        End Sub

        Protected Sub Enter(format As String, ParamArray args() As Object)
            ___BRDebug.Append($"{Me.GetType.Name} enter {String.Format(format, args)}", DebugMode.Connections)
        End Sub

        ''' <summary>Trace: a value the call resolved on its way.</summary>
        Protected Sub Final(format As String, ParamArray args() As Object)
            ___BRDebug.Append($"{Me.GetType.Name} {String.Format(format, args)}", DebugMode.Connections)
        End Sub

        ''' <summary>Trace: a hub call ends, with why.</summary>
        Protected Sub [Exit](Optional message As String = "")
            ___BRDebug.Append($"{Me.GetType.Name} exit {message}", DebugMode.Connections)
        End Sub

        ''' <summary>Trace: a hub call starts; returns the header its end is traced with.</summary>
        Protected Function BeginMethodDebug(format As String, ParamArray args() As Object) As String
            Dim header = $"{Me.GetType.Name} {String.Format(format, args)}"
            ___BRDebug.Append($"{header} enter", DebugMode.Connections)
            Return header
        End Function

        Protected Sub EndMethodDebug(message As String, header As String)
            ___BRDebug.Append($"{header} exit {message}", DebugMode.Connections)
        End Sub
    End Class
End Namespace

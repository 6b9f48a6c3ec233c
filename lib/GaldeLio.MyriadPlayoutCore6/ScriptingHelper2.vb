Imports System.Runtime.Remoting.Messaging
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports Microsoft.ClearScript.V8

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' The host objects a version 6 command script sees. <c>Commands.Run("Area.Verb(...)")</c> runs
    ''' a command line through the processor and gives its return value; its whole result is kept
    ''' as the script's "LastPerformResult".
    ''' </summary>
    Public NotInheritable Class ScriptingHelper2
        Private Sub New()
        End Sub

        Public Shared Sub AddScriptObjectsToEngine(engine As V8ScriptEngine, processor As ProcessorBase)
            engine.AddHostObject("Commands", New ScriptCommands(processor))
        End Sub

        ''' <summary>Writes the scripts' host objects as TypeScript declarations, for the command editor (Monaco) to offer their members.</summary>
        Public Shared Sub CacheScriptObjectTypes(fileName As String)
            Try
                Dim members = GetType(ScriptCommands).GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly).
                    Select(Function(m) $"    {m.Name}({String.Join(", ", m.GetParameters.Select(Function(p) p.Name & If(p.ParameterType Is GetType(String), ": string", ": any")))}): any;")
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fileName))
                IO.File.WriteAllText(fileName, "declare const Commands: {" & vbLf & String.Join(vbLf, members) & vbLf & "};" & vbLf)
            Catch ex As Exception
                ReportError("Writing the script objects' declarations to " & fileName, ex, True)
            End Try
        End Sub

        Public Class ScriptCommands
            Private ReadOnly _Processor As ProcessorBase

            Friend Sub New(processor As ProcessorBase)
                _Processor = processor
            End Sub

            Public Function Run(commandText As String) As Object
                Dim result = Task.Run(Function() _Processor.PerformCommandAsync(commandText, "", ProcessorBase.CommandSourceEnum.InlineCommand)).GetAwaiter().GetResult()
                CallContext.SetData("LastPerformResult", CType(result, PerformResult?))
                Return result.ReturnValue
            End Function
        End Class
    End Class
End Namespace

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

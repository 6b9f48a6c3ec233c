' Stand-in for WebView2.DevTools.Dom's WebView2DevToolsContext (not served): runs a named page
' function through CoreWebView2.ExecuteScriptAsync and hands back its JSON result.
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Namespace WebView2.DevTools.Dom
    Public Class WebView2DevToolsContext
        Private _CoreWebView2 As CoreWebView2

        Friend Sub New(coreWebView2 As CoreWebView2)
            Me._CoreWebView2 = coreWebView2
        End Sub

        ''' <summary>
        ''' Calls the page function with the arguments serialised as JSON.
        ''' </summary>
        Public Async Function EvaluateFunctionAsync(script As String, ParamArray args As Object()) As Task(Of JsonElement)
            Dim call_ As String = $"({script})({String.Join(",", Array.ConvertAll(args, Function(a) JsonSerializer.Serialize(a)))})"
            Dim json As String = Await Me._CoreWebView2.ExecuteScriptAsync(call_)
            Using document As JsonDocument = JsonDocument.Parse(If(String.IsNullOrEmpty(json), "null", json))
                Return document.RootElement.Clone()
            End Using
        End Function

        Public Function DisposeAsync() As ValueTask
            Me._CoreWebView2 = Nothing
            Return New ValueTask()
        End Function
    End Class

    Public Module CoreWebView2Extensions
        <Runtime.CompilerServices.Extension>
        Public Function CreateDevToolsContextAsync(coreWebView2 As CoreWebView2) As Task(Of WebView2DevToolsContext)
            Return Task.FromResult(New WebView2DevToolsContext(coreWebView2))
        End Function
    End Module
End Namespace

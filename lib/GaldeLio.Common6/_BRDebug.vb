Namespace GaldeLio.Common6
    ''' <summary>
    ''' The debug log used with Using: EnterMethod writes the entry line and returns a token that
    ''' writes the exit line when disposed.
    ''' </summary>
    Public NotInheritable Class _BRDebug
        ''' <summary>
        ''' The private constructor means the class is only used through its shared members and is
        ''' never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Dispose runs without caller information, so the token keeps the method name that
        ''' EnterMethod captured and the exit line names the same method as the entry line.
        ''' </summary>
        Private NotInheritable Class MethodToken
            Implements IDisposable

            Private ReadOnly _Method As String

            Public Sub New(method As String)
                _Method = method
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' The exit line written by the token always has an empty message and Trace mode.
                ___BRDebug.ExitMethod2(DebugMode.Trace, "", _Method, "", 0)
            End Sub
        End Class

        ''' <summary>
        ''' CallerMemberName fills in method when it is omitted. The entry line is written before
        ''' the token is returned, so the exit line only appears if the caller disposes the token,
        ''' typically at the end of a Using block.
        ''' </summary>
        Public Shared Function EnterMethod(Optional message As String = "", <Runtime.CompilerServices.CallerMemberName> Optional method As String = "") As IDisposable
            ___BRDebug.EnterMethod2(DebugMode.Trace, message, method, "", 0)
            Return New MethodToken(method)
        End Function

        Public Shared Sub ExitMethod(Optional message As String = "", <Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
            ___BRDebug.ExitMethod2(DebugMode.Trace, message, method, "", 0)
        End Sub

        ''' <summary>
        ''' This matches ExitMethod except that message must be given.
        ''' </summary>
        Public Shared Sub ExitMethod2(message As String, <Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
            ___BRDebug.ExitMethod2(DebugMode.Trace, message, method, "", 0)
        End Sub

        Public Shared Sub Append(message As String)
            ___BRDebug.Append(message)
        End Sub

        ''' <summary>
        ''' silentMode is passed through, and the text from ___BRDebug.ReportError is returned
        ''' unchanged.
        ''' </summary>
        Public Shared Function ReportError(text As String, ex As Exception, silentMode As Boolean) As String
            Return ___BRDebug.ReportError(text, ex, silentMode)
        End Function
    End Class
End Namespace

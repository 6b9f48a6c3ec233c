Imports System.IO
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    ''' <summary>
    ''' The debug log: method entries and exits, plain lines and reported errors. Lines go to the
    ''' debug file when one is set, else to the trace listeners.
    ''' </summary>
    <HideModuleName>
    Public Module ___BRDebug
        Private ReadOnly _Lock As New Object
        Private ReadOnly _EnabledModes As New HashSet(Of DebugMode)

        ''' <summary>The file debug lines are appended to; Nothing writes them to Trace.</summary>
        Public Property DebugFileName As String

        Public Sub EnableDebugMode(mode As DebugMode, enabled As Boolean)
            SyncLock _Lock
                If enabled Then _EnabledModes.Add(mode) Else _EnabledModes.Remove(mode)
            End SyncLock
        End Sub

        Public Function IsDebugModeEnabled(mode As DebugMode) As Boolean
            SyncLock _Lock
                Return _EnabledModes.Contains(mode)
            End SyncLock
        End Function

        Public Sub Append(message As String)
            Dim line = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{Threading.Thread.CurrentThread.ManagedThreadId}] {message}"
            SyncLock _Lock
                Try
                    If String.IsNullOrEmpty(DebugFileName) Then
                        System.Diagnostics.Trace.WriteLine(line)
                    Else
                        File.AppendAllText(DebugFileName, line & Environment.NewLine)
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        Public Sub Append(message As String, mode As DebugMode)
            If IsDebugModeEnabled(mode) Then Append(message)
        End Sub

        Public Sub EnterMethod2(mode As DebugMode, Optional message As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            If IsDebugModeEnabled(mode) Then Append($"> {Path.GetFileNameWithoutExtension(file)}.{method}:{line} {message}")
        End Sub

        Public Sub ExitMethod2(mode As DebugMode, Optional message As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            If IsDebugModeEnabled(mode) Then Append($"< {Path.GetFileNameWithoutExtension(file)}.{method}:{line} {message}")
        End Sub

        ''' <summary>
        ''' Logs the error and returns its text. Unless silent, the text is also shown to the user.
        ''' </summary>
        Public Function ReportError(text As String, ex As Exception, Optional silentMode As Boolean = False, Optional logOnly As Boolean = False) As String
            Return ReportError(Nothing, text, ex, silentMode, logOnly)
        End Function

        Public Function ReportError(owner As Object, text As String, ex As Exception, Optional silentMode As Boolean = False, Optional logOnly As Boolean = False) As String
            Dim message = If(ex Is Nothing, text, If(String.IsNullOrEmpty(text), ex.Message, $"{text}: {ex.Message}"))
            Append("ERROR " & message & If(ex Is Nothing, "", Environment.NewLine & ex.ToString))
            If Not silentMode AndAlso Not logOnly Then
                ' Where WPF can't be loaded (no display), ShowError fails as it is compiled: the error stays logged.
                Try
                    ShowError(owner, message)
                Catch loadException As Exception
                End Try
            End If
            Return message
        End Function

        <MethodImpl(MethodImplOptions.NoInlining)>
        Private Sub ShowError(owner As Object, message As String)
            Try
                Dim window = TryCast(owner, System.Windows.Window)
                If window Is Nothing Then
                    System.Windows.MessageBox.Show(message)
                Else
                    System.Windows.MessageBox.Show(window, message)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns the text from start up to the separator (or to the end). position is set to the
        ''' index just after the separator, or -1 when there is none.
        ''' </summary>
        Public Function ParseLine(text As String, start As Integer, separator As String, ByRef position As Integer, trimResult As Boolean, skipRepeatedSeparators As Boolean) As String
            If text Is Nothing OrElse start >= text.Length Then
                position = -1
                Return ""
            End If
            Dim found = text.IndexOf(separator, start, StringComparison.Ordinal)
            Dim result As String
            If found < 0 Then
                result = text.Substring(start)
                position = -1
            Else
                result = text.Substring(start, found - start)
                position = found + separator.Length
                If skipRepeatedSeparators Then
                    While String.CompareOrdinal(text, position, separator, 0, separator.Length) = 0 AndAlso position < text.Length
                        position += separator.Length
                    End While
                End If
            End If
            Return If(trimResult, result.Trim, result)
        End Function
    End Module
End Namespace

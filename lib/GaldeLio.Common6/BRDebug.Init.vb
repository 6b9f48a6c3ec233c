Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace GaldeLio.Common6
    Partial Public Module ___BRDebug
        ''' <summary>
        ''' How long CleanupAsync keeps debug files, by last write time.
        ''' </summary>
        Private Const DEBUG_FILE_DAYS_KEPT As Integer = 14
        ''' <summary>
        ''' Set by InitDebug; it names the log file and limits CleanupAsync to this program's files.
        ''' </summary>
        Private _DebugName As String

        ''' <summary>The program's debug level; Off writes no method entries or exits.</summary>
        Public Property DebugMode As DebugMode

        Public ReadOnly Property DebugEnabled As Boolean
            Get
                Return DebugMode <> DebugMode.Off
            End Get
        End Property

        ''' <summary>
        ''' Takes DebugMode at the end of every InitDebug, whether or not the switch was given.
        ''' </summary>
        Public ReadOnly Property SharedConfig As New DebugConfig

        Public ReadOnly Property DebugFolder As String
            Get
                ' CommonApplicationData is shared by all users of the computer.
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Debug")
            End Get
        End Property

        ''' <summary>
        ''' Reads the command line: "/debug" switches the debug file on, "/debug=Trace" also picks the
        ''' level. The file is named after the program (or debugName) and the day.
        ''' </summary>
        Public Sub InitDebug(debugName As String, args As List(Of String))
            ' Without a name, the entry assembly's file name is used; with no entry assembly the
            ' name is "debug".
            _DebugName = If(String.IsNullOrWhiteSpace(debugName), Path.GetFileNameWithoutExtension(If(Reflection.Assembly.GetEntryAssembly()?.Location, "debug")), debugName)
            ' Only the first argument starting with "/debug" counts, ignoring case.
            Dim switch = args?.FirstOrDefault(Function(a) a.StartsWith("/debug", StringComparison.OrdinalIgnoreCase))
            If switch IsNot Nothing Then
                Dim level As DebugMode = DebugMode.Debug
                ' Any "=" found lies after "/debug", so a present "=" always gives a position
                ' above 0.
                Dim equalsAt = switch.IndexOf("="c)
                ' "/debug=Trace" picks Trace; on a failed parse TryParse sets level to the enum's
                ' zero value rather than keeping Debug.
                If equalsAt > 0 Then [Enum].TryParse(switch.Substring(equalsAt + 1), True, level)
                DebugMode = level
                ' Does nothing when the folder already exists.
                Directory.CreateDirectory(DebugFolder)
                ' One file per program per day, e.g. "MyApp_" followed by the eight-digit day and
                ' ".log".
                DebugFileName = Path.Combine(DebugFolder, $"{_DebugName}_{DateTime.Now:yyyyMMdd}.log")
                ' Switches the chosen level on, so Append2 lets its entries through.
                EnableDebugMode(level, True)
            End If
            ' Runs even without the switch, copying whatever DebugMode already is.
            SharedConfig.DebugMode = DebugMode
        End Sub

        Public Sub EnterMethod2(Optional message As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            ' The caller attributes fill in the file, method and line, giving lines such as ">
            ' Form1.Load:57 text".
            If DebugEnabled Then Append($"> {Path.GetFileNameWithoutExtension(file)}.{method}:{line} {message}")
        End Sub

        Public Sub ExitMethod2(Optional message As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            If DebugEnabled Then Append($"< {Path.GetFileNameWithoutExtension(file)}.{method}:{line} {message}")
        End Sub

        ''' <summary>Lines are written as they come, so only the trace listeners hold any back.</summary>
        Public Sub FlushAsyncLogs()
            ' Only the Trace listeners can buffer, so flushing them is enough.
            System.Diagnostics.Trace.Flush()
        End Sub

        ''' <summary>Deletes this program's debug files older than two weeks.</summary>
        Public Function CleanupAsync() As Task
            ' Runs on the thread pool, so the caller can await it or let it run.
            Return Task.Run(Sub()
                                If Not Directory.Exists(DebugFolder) Then Return
                                Dim oldest = DateTime.Now.AddDays(-DEBUG_FILE_DAYS_KEPT)
                                ' The pattern matches only this program's files, leaving other
                                ' programs' logs alone.
                                For Each file In Directory.GetFiles(DebugFolder, $"{_DebugName}_*.log")
                                    Try
                                        ' A file that cannot be read or deleted, such as one in
                                        ' use, is skipped and the rest are still checked.
                                        If IO.File.GetLastWriteTime(file) < oldest Then IO.File.Delete(file)
                                    Catch ex As IOException
                                    End Try
                                Next
                            End Sub)
        End Function
    End Module
End Namespace

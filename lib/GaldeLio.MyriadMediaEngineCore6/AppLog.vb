Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' An activity log that can also be written to a daily file and shown in a window. The entries
    ''' carry no severity, so WarningAndAbove shows every entry; it is changed on the thread that
    ''' made the log (the window's), whichever thread adds.
    ''' </summary>
    Public Class AppLog
        Inherits AppLogList

        <Flags>
        Public Enum FileFlags
            None = 0
            ForceNewLogFile = 1
            UserLogging = 2
            MediaSync = 4
            MainLog = 8
        End Enum

        Private ReadOnly _Context As SynchronizationContext = SynchronizationContext.Current
        Private _LogFileName As String

        Public ReadOnly Property WarningAndAbove As New ObservableCollection(Of AppLogItemStruct)

        Public Sub New()
            AddHandler ItemAdded, AddressOf OnItemAdded
        End Sub

        ''' <summary>
        ''' Writes each later entry to "name_yyyyMMdd.log" in folder, when enabled. ForceNewLogFile
        ''' starts that file afresh.
        ''' </summary>
        Public Sub SetupLogging(folder As String, name As String, flags As FileFlags, enabled As Boolean)
            If Not enabled OrElse String.IsNullOrWhiteSpace(folder) Then
                _LogFileName = Nothing
                Return
            End If
            Directory.CreateDirectory(folder)
            _LogFileName = Path.Combine(folder, $"{name}_{DateTime.Now:yyyyMMdd}.log")
            If flags.HasFlag(FileFlags.ForceNewLogFile) AndAlso File.Exists(_LogFileName) Then File.Delete(_LogFileName)
        End Sub

        Private Sub OnItemAdded(item As AppLogItemStruct)
            If _LogFileName IsNot Nothing Then
                SyncLock Me
                    Try
                        File.AppendAllText(_LogFileName, item.ToString & Environment.NewLine)
                    Catch ex As IOException
                    End Try
                End SyncLock
            End If
            If _Context Is Nothing Then
                WarningAndAbove.Add(item)
            Else
                _Context.Post(Sub(state) WarningAndAbove.Add(item), Nothing)
            End If
        End Sub
    End Class
End Namespace

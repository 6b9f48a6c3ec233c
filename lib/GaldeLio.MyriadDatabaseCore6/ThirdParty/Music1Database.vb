Imports System.Data.SQLite
Imports System.IO
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A Music1 scheduling database (.m1 file, read as SQLite): its song categories, rows of its
    ''' Categories table. With a working copy the file is copied first, so the original stays free;
    ''' Cleanup deletes the copy.
    ''' </summary>
    Public Class Music1Database
        Private ReadOnly _UseWorkingCopy As Boolean
        Private _WorkingFile As String

        Public Property OriginalDatabaseFile As String

        Public Sub New(useWorkingCopy As Boolean)
            _UseWorkingCopy = useWorkingCopy
        End Sub

        ''' <summary>The song categories, numbered in the file's order.</summary>
        Public Async Function ReadCategoriesAsync(progress As ProgressItem) As Task(Of List(Of StationAttribute))
            If _UseWorkingCopy AndAlso _WorkingFile Is Nothing Then
                _WorkingFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".m1")
                File.Copy(OriginalDatabaseFile, _WorkingFile)
            End If
            Dim categories As New List(Of StationAttribute)
            Using connection As New SQLiteConnection(New SQLiteConnectionStringBuilder With {.DataSource = If(_WorkingFile, OriginalDatabaseFile), .ReadOnly = True, .FailIfMissing = True}.ConnectionString)
                Await connection.OpenAsync()
                Using command As New SQLiteCommand("SELECT [Name] FROM [Categories] ORDER BY [rowid]", connection)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            categories.Add(New StationAttribute(0, MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category, categories.Count + 1, reader.GetString(0)))
                        End While
                    End Using
                End Using
            End Using
            If progress IsNot Nothing Then progress.Progress = 100
            Return categories
        End Function

        Public Sub Cleanup()
            SQLiteConnection.ClearAllPools()
            If _WorkingFile IsNot Nothing AndAlso File.Exists(_WorkingFile) Then File.Delete(_WorkingFile)
            _WorkingFile = Nothing
        End Sub
    End Class
End Namespace

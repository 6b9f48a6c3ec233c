Imports System.Collections.Concurrent

Namespace GaldeLio.Common6
    ''' <summary>The program's tasks still running (live updates, loading playlists...), by name; the program isn't closed while any runs.</summary>
    Public Class ActiveTasks
        Public Shared ReadOnly Property CurrentActions As New ConcurrentDictionary(Of String, Date)
    End Class
End Namespace

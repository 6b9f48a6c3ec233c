Imports System.Runtime.Serialization
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class DesktopAppShared
    ''' <summary>Reads a user's tile preferences file; Nothing when it is missing or can't be read.</summary>
    Public Shared Function ReadUserTilePreferences(fileName As String) As TilePreferencesDictionary
        ' A missing file gives Nothing without reporting any error, so a user who has never saved
        ' tile preferences gets no message.
        If Not IO.File.Exists(fileName) Then Return Nothing
        Try
            Using stream = IO.File.OpenRead(fileName)
                ' Any failure to open or deserialize the file lands in the Catch below, including
                ' content that doesn't match TilePreferencesDictionary.
                Return DirectCast(New DataContractSerializer(GetType(TilePreferencesDictionary)).ReadObject(stream), TilePreferencesDictionary)
            End Using
        Catch ex As Exception
            ' Read errors always pass True here, the value the writer's parameter calls
            ' silentMode.
            BRDebug.ReportError("Reading tile preferences " & fileName, ex, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>Writes a user's tile preferences file; False when it can't be written.</summary>
    Public Shared Function WriteUserTilePreferences(fileName As String, tilePreferences As TilePreferencesDictionary, Optional silentMode As Boolean = True) As Boolean
        Try
            ' CreateDirectory makes any missing folders and leaves an existing folder as it is, so
            ' the first save into a new folder works.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fileName))
            ' File.Create replaces the content of any existing file at this path.
            Using stream = IO.File.Create(fileName)
                Dim serializer As New DataContractSerializer(GetType(TilePreferencesDictionary))
                serializer.WriteObject(stream, tilePreferences)
            End Using
            Return True
        Catch ex As Exception
            ' The caller's silentMode goes to the error report, and the False result tells the
            ' caller that nothing was saved.
            BRDebug.ReportError("Writing tile preferences " & fileName, ex, silentMode)
            Return False
        End Try
    End Function
End Class

Imports Newtonsoft.Json
Imports GaldeLio.Common6
Imports System.IO

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaItem
        Public Enum ReadFromFileResultEnum
            NoMatch
            Success
        End Enum

        ''' <summary>The item's title, by the name the programs give it.</summary>
        Public Property ItemTitle As String
            Get
                Return Title
            End Get
            Set(value As String)
                Title = value
            End Set
        End Property

        ''' <summary>The item's artists, each naming its entry of ArtistNames (a name set here is set there).</summary>
        <JsonIgnore>
        Public ReadOnly Property Artists As MediaArtistList
            Get
                Return New MediaArtistList(ArtistNames)
            End Get
        End Property

        Public Sub AddArtist(artistId As Integer, artistName As String)
            ArtistNames.Add(artistName)
        End Sub

        ''' <summary>
        ''' Makes the item play that file; with readTimings its length is read from the file's audio.
        ''' NoMatch (reported unless silent) when the file's audio can't be read.
        ''' </summary>
        Public Function ReadFromFile(filename As String, readTimings As Boolean, silentMode As Boolean) As ReadFromFileResultEnum
            If readTimings Then
                Try
                    Using reader As New NAudio.Wave.MediaFoundationReader(filename)
                        Duration = reader.TotalTime
                    End Using
                Catch ex As Exception
                    ReportError($"Reading the audio of {filename}", ex, silentMode)
                    Return ReadFromFileResultEnum.NoMatch
                End Try
            End If
            FileName = filename
            MediaLocation = filename
            Return ReadFromFileResultEnum.Success
        End Function

        ''' <summary>
        ''' Title and artist from a file name "Artist - Title" ("Title - Artist" when titleFirst); a
        ''' name without " - " is all title.
        ''' </summary>
        Public Sub SetTitleAndArtistsFromFilename(filename As String, titleFirst As Boolean)
            Dim parts = Path.GetFileNameWithoutExtension(filename).Split(New String() {" - "}, 2, StringSplitOptions.None)
            ArtistNames.Clear()
            If parts.Length < 2 Then
                Title = parts(0).Trim
            Else
                Title = If(titleFirst, parts(0), parts(1)).Trim
                ArtistNames.Add(If(titleFirst, parts(1), parts(0)).Trim)
            End If
        End Sub
    End Class
End Namespace

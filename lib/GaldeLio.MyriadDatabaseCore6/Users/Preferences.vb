Imports System.IO
Imports System.Xml.Serialization

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A user's preferences, kept as Preferences6x.xml in the user's own folder under the users
    ''' location (BaseDirectory), beside the user's other preference files.
    ''' </summary>
    <XmlRoot("preferences")>
    Partial Public Class Preferences
        Private Const PREFERENCES_FILENAME As String = "Preferences6x.xml"

        ''' <summary>The user's folder the preference files are kept in.</summary>
        <XmlIgnore>
        Public Property BaseDirectory As String

        Public Property MediaItems As New MediaItemPreferences
        Public Property SmoothEdit As New SmoothEditPreferences
        Public Property Players As New PlayerPreferences
        Public Property Recorders As New RecorderPreferences
        Public Property Layout As New LayoutPreferences
        Public Property LogItems As New LogItemPreferences
        Public Property General As New GeneralPreferences

        ''' <summary>
        ''' The preferences of that user, from the user's folder under usersDirectory (made when
        ''' missing); defaults when the user has none saved yet. Nothing, reported unless silent,
        ''' when they can't be read.
        ''' </summary>
        Public Shared Function LoadUserPreferences(loginName As String, usersDirectory As String, silentMode As Boolean) As Preferences
            Try
                Dim folder = Path.Combine(usersDirectory, loginName)
                Directory.CreateDirectory(folder)
                Dim filename = Path.Combine(folder, PREFERENCES_FILENAME)
                Dim result As Preferences
                If File.Exists(filename) Then
                    Using stream = File.OpenRead(filename)
                        result = DirectCast(New XmlSerializer(GetType(Preferences)).Deserialize(stream), Preferences)
                    End Using
                Else
                    result = New Preferences
                End If
                result.BaseDirectory = folder
                Return result
            Catch ex As Exception
                ReportError($"Reading the preferences of {loginName}", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>Writes the preferences to the user's folder; False, reported unless silent, when they can't be written.</summary>
        Public Function SavePreferences(Optional silentMode As Boolean = False) As Boolean
            Try
                Using stream = File.Create(Path.Combine(BaseDirectory, PREFERENCES_FILENAME))
                    Call New XmlSerializer(GetType(Preferences)).Serialize(stream, Me)
                End Using
                Return True
            Catch ex As Exception
                ReportError("Saving the user's preferences", ex, silentMode)
                Return False
            End Try
        End Function
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
    ''' <summary>An item of an mAirList database (times in seconds), with its attributes and folders.</summary>
    Public Class mAirListTrack
        Public Property Idx As Integer
        Public Property ExternalId As String
        Public Property Title As String
        Public Property Artist As String
        Public Property Filename As String
        ''' <summary>
        ''' Times are in seconds; the class keeps no rule between Duration and the cue, ramp and
        ''' fade points.
        ''' </summary>
        Public Property Duration As Double
        Public Property CueIn As Double
        Public Property CueOut As Double
        Public Property RampEnd As Double
        Public Property FadeOut As Double
        ''' <summary>
        ''' Keys are compared ordinally and ignoring case, so "Genre" and "genre" name one
        ''' attribute, and writing the second replaces the first's value.
        ''' </summary>
        Public Property Attributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property Folders As New List(Of String)
    End Class
End Namespace

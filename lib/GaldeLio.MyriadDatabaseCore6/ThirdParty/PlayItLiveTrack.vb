Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A track row of a PlayIt Live database (times in seconds).</summary>
    Public Class PlayItLiveTrack
        ''' <summary>
        ''' The GUID becomes the external reference that repeat imports match on.
        ''' </summary>
        Public Property GUID As String
        Public Property Title As String
        Public Property Artist As String
        Public Property Album As String
        Public Property Year As Integer
        Public Property Filename As String
        Public Property Duration As Double
        ''' <summary>
        ''' CueIn and CueOut become the media length only when CueOut is greater than CueIn.
        ''' </summary>
        Public Property CueIn As Double
        Public Property CueOut As Double
        Public Property IntroEnd As Double
        Public Property SegueStart As Double
        ''' <summary>
        ''' This is the GUID of a track group row, used as the key into
        ''' PlayItLiveDatabase.GroupAttributes.
        ''' </summary>
        Public Property TrackGroupGUID As String
    End Class
End Namespace

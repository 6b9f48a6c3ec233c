Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A row of the ENCO DAD CUTS.DBF table (times in milliseconds); the cut number becomes the Media ID.</summary>
    Public Class EncoDADCut
        Public Property CUT As String
        Public Property TITLE As String
        Public Property ARTIST As String
        Public Property GROUP As String
        Public Property LENGTH As Integer
        Public Property INTRO As Integer
        Public Property EOM As Integer
        Public Property STARTDATE As Date?
        Public Property KILLDATE As Date?
    End Class
End Namespace

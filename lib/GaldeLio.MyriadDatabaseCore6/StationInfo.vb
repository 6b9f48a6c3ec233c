Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A station of a Myriad database, as its Stations row holds it.</summary>
    Partial Public Class StationInfo
        Public Property StationId As Integer
        Public Property StationName As String
        Public Property Tagline As String
        ''' <summary>The station's logo image file, if it has one.</summary>
        Public Property LogoFilename As String

        Public Overrides Function ToString() As String
            Return StationName
        End Function
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Adverts
    ''' <summary>A line of an advert's booking: the station it plays on.</summary>
    Public Class AdvertLine
        Public Property StationId As Integer
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabase
        ''' <summary>
        ''' Created on first read and then kept, so later reads share one storage that is bound to
        ''' this database.
        ''' </summary>
        Private _AdvertsStorage As Adverts.AdvertsStorage

        ''' <summary>The database's advert bookings.</summary>
        Public ReadOnly Property AdvertsStorage As Adverts.AdvertsStorage
            Get
                If _AdvertsStorage Is Nothing Then _AdvertsStorage = New Adverts.AdvertsStorage(Me)
                Return _AdvertsStorage
            End Get
        End Property
    End Class
End Namespace

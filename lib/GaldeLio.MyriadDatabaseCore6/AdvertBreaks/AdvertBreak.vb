Namespace GaldeLio.MyriadDatabaseCore6.AdvertBreaks
    ''' <summary>One advert break of a station's log, known by its reference time: the items it plays and its length.</summary>
    Public Class AdvertBreak
        Public Property ReferenceDateTimeUtc As Date
        Public Property Items As New List(Of LogItem)

        Public ReadOnly Property Duration As TimeSpan
            Get
                Return TimeSpan.FromTicks(Items.Sum(Function(i) If(i.MediaItem?.Duration, TimeSpan.Zero).Ticks))
            End Get
        End Property
    End Class
End Namespace

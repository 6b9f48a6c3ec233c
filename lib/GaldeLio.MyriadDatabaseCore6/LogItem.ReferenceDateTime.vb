Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LogItem
        ''' <summary>The time the item is scheduled for, which names a split or advert break in every station that carries it.</summary>
        Public Property ReferenceDateTimeUtc As Date
    End Class
End Namespace

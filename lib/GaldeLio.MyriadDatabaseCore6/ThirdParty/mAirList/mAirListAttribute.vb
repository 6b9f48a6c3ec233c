Namespace GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
    ''' <summary>A source value of mAirList items: an item attribute, or with IsFolder a folder the item is in.</summary>
    Public Class mAirListAttribute
        Public Property Name As String
        Public Property IsFolder As Boolean

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
    ''' <summary>The mappings of an mAirList import, with the media fields and attributes they may point at.</summary>
    Public Class AttributeMappingCollection
        Public Property Mappings As New List(Of AttributeMapping)
        Public Property MediaFields As New List(Of MediaCustomFieldType)
        Public Property MediaAttributes As New List(Of StationAttribute)
    End Class
End Namespace

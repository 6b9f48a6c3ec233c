Namespace GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
    ''' <summary>Where a mapped mAirList value goes: nowhere, a media field, or a station attribute.</summary>
    Public Class DestinationAttribute
        Public Enum DestinationTypeEnum
            None
            Field
            Attribute
        End Enum

        Public Property DestinationType As DestinationTypeEnum
        Public Property MediaField As MediaCustomFieldType
        Public Property MediaAttribute As StationAttribute
    End Class
End Namespace

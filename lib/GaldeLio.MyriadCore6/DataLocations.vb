Namespace GaldeLio.MyriadCore6
    ''' <summary>Where a file of a media item is looked for.</summary>
    Public Class DataLocations
        Public Enum LocationTypeEnum
            PrimaryLocation = 0
            Local = PrimaryLocation
            Cloud = 1
        End Enum
    End Class
End Namespace

Namespace GaldeLio.MyriadCore6
    ''' <summary>Where a media item's files are looked for.</summary>
    Public NotInheritable Class DataLocations
        Private Sub New()
        End Sub

        Public Enum LocationTypeEnum
            Local = 0
            Cloud = 1
            PrimaryLocation = 2
        End Enum
    End Class
End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The kinds of attribute a media item can carry.</summary>
    Public Class AttributeTypeInfo
        ''' <summary>
        ''' All (-1) stands for every kind. The values run 1 to 6 and 10 to 18, so the values 7 to 9
        ''' name no member.
        ''' </summary>
        Public Enum AttributesTypeEnum
            All = -1
            Category = 1
            Type = 2
            Gender = 3
            ItemCategory = 4
            audiocategories = 5
            stationattribute_songsourcelibrary = 6
            SongArtist = 10
            SongAlbum = 11
            SongReleaseYear = 12
            SongCurrent = 13
            SongGold = 14
            SongHot = 15
            SongArtWork = 16
            SongTag = 17
            SongUserDefined = 18
        End Enum
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Marks a tile's or layout part's property as a setting kept in the layout file and shown in the layout editor.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class ViewTileLayoutSetting
        Inherits Attribute
    End Class
End Namespace

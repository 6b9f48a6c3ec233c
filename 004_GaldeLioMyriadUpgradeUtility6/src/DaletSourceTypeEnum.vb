''' <summary>Where a Dalet database is read from.</summary>
Public Enum DaletSourceTypeEnum
    MsSqlServer
    SqlAnywhere
End Enum

Namespace GaldeLio.MyriadDatabaseCore6.StationExports
    ''' <summary>The kinds of scheduled-log export a station can have.</summary>
    Public Enum StationExportTypeEnum
        <ComponentModel.Description("Myriad legacy log file")>
        MyriadLegacy
    End Enum

    <Flags>
    Public Enum StationExportSupportedFeaturesFlags
        None = 0
        CanOnlyExportOneFile = 1
    End Enum

    ''' <summary>One scheduled-log export of a station (table StationExports).</summary>
    Public Interface IStationExportSettings
        ReadOnly Property ExportType As StationExportTypeEnum
        ReadOnly Property SupportedFeatures As StationExportSupportedFeaturesFlags
        Property Description As String
        ReadOnly Property LogFilesLocation As LogFilesLocation
    End Interface
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Where an export writes its log files.</summary>
    Public Class LogFilesLocation
        Public Enum LocationTypeEnum
            OnePath
        End Enum

        Public Property LocationType As LocationTypeEnum
        Public Property FirstFilePath As String = ""
    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.MultiStation
    ''' <summary>The media engine a station opened in multi-station mode plays through: the program's own, or one of its own.</summary>
    Public Enum MediaEngineModeEnum
        SingleEngine
        PerStation
        Local = SingleEngine
        Remote = PerStation
    End Enum

    ''' <summary>A station opened in multi-station mode, and its media engine.</summary>
    Public Class MultiStationSettings
        Public Property StationId As Integer
        Public Property MediaEngineMode As MediaEngineModeEnum
    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        Public ReadOnly Property MultiStation As New MultiStationList

        ''' <summary>The stations opened in multi-station mode (profile element multiStation).</summary>
        Public Class MultiStationList
            Public ReadOnly Property Stations As New List(Of Global.GaldeLio.MyriadPlayoutCore6.MultiStation.MultiStationSettings)
        End Class
    End Class
End Namespace

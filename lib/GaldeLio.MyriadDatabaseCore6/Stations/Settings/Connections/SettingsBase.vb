Imports GaldeLio.MyriadCore6.Connections

Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
    ''' <summary>One outside connection of a station (encoder service, OCP), kept in the station's settings.</summary>
    Partial Public Class SettingsBase
        Public Property ConnectionType As ConnectionTypeEnum
        Public Property ComputerAddress As String = ""
        Public Property Enabled As Boolean
        ''' <summary>The connection's number among the station's connections of its kind (e.g. encoder 1, 2).</summary>
        Public Property ConnectionNumber As Integer

        Public ReadOnly Property EffectiveComputerAddress As String
            Get
                Return If(ComputerAddress, "").Trim
            End Get
        End Property

        Public ReadOnly Property EffectiveEnabled As Boolean
            Get
                Return Enabled
            End Get
        End Property
    End Class
End Namespace

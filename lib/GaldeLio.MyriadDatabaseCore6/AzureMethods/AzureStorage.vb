' Stand-in for the link to a cloud-hosted (Azure) station, a remote service that can't be had here:
' the program is never connected to one, so it keeps its own licence check, databases and names.
Namespace GaldeLio.MyriadDatabaseCore6.AzureMethods
    ''' <summary>The settings a cloud-hosted station hands the program.</summary>
    Public Class AzureStationSettings
        Public Property DatabasesLocationBypassed As Boolean
    End Class

    Public Module AzureStorage
        Public ReadOnly Property IsConnected As Boolean = False
        Public ReadOnly Property StationName As String = ""
        Public ReadOnly Property StationId As Integer = 0
        Public ReadOnly Property CurrentSettings As New AzureStationSettings

        ''' <summary>The name this computer is known by.</summary>
        Public Function GetEffectiveMachineName() As String
            Return Environment.MachineName
        End Function

        ''' <summary>The name a new location of this computer gets for the program (e.g. "STUDIO1 Playout").</summary>
        Public Function GetDefaultLocationName(softwareName As String) As String
            Return $"{GetEffectiveMachineName()} {softwareName}"
        End Function
    End Module
End Namespace

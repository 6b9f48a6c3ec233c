Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The computer and program RegisterLocationAsync records as a location.</summary>
    Public Class RegisterLocationParams
        Public Property MachineName As String
        Public Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property Version As String
        Public Property Description As String
        Public Property ProfileName As String
        ''' <summary>The addresses the location is reached at, when given instead of its own.</summary>
        Public Property OverrideIPAddresses As List(Of String)

        Public Sub New(machineName As String, softwareType As LocationInfo.SoftwareTypeEnum, version As String, description As String, profileName As String)
            Me.MachineName = machineName
            Me.SoftwareType = softwareType
            Me.Version = version
            Me.Description = description
            Me.ProfileName = profileName
        End Sub
    End Class
End Namespace

Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>The playout settings of a program that runs a media engine.</summary>
    Public Class PlayoutEngineSettingsBase
        Inherits PlayoutSettingsCore

        Public Sub New()
        End Sub

        Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
            MyBase.New(softwareType)
        End Sub
    End Class
End Namespace

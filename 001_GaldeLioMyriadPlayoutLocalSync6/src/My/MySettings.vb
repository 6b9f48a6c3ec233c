Imports System.Configuration

Namespace My
    ''' <summary>
    ''' The user settings this program keeps between runs: the profile last chosen, and whether
    ''' the settings of an earlier version still need to be upgraded.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        <UserScopedSetting, DefaultSettingValue("")>
        Public Property LastProfile As String
            Get
                Return CStr(Me("LastProfile"))
            End Get
            Set(value As String)
                Me("LastProfile") = value
            End Set
        End Property

        <UserScopedSetting, DefaultSettingValue("True")>
        Public Property UpgradeRequired As Boolean
            Get
                Return CBool(Me("UpgradeRequired"))
            End Get
            Set(value As Boolean)
                Me("UpgradeRequired") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace

Imports System.Configuration

Namespace My
    ''' <summary>The user's settings for this program, kept in user.config.</summary>
    Public NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' One shared instance for the program, wrapped by Synchronized so that it can be used from
        ''' more than one thread.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        ''' <summary>True until the settings of an earlier version have been taken over.</summary>
        <UserScopedSetting, DefaultSettingValue("True")>
        Public Property UpgradeRequired As Boolean
            Get
                ' Values are read and written by name through the settings indexer, and NameOf
                ' keeps that name equal to the property's own name.
                Return CBool(Me(NameOf(UpgradeRequired)))
            End Get
            Set(value As Boolean)
                ' This changes only the value in memory; it reaches user.config when the settings
                ' are saved.
                Me(NameOf(UpgradeRequired)) = value
            End Set
        End Property

        ''' <summary>
        ''' Starts False for a user with no saved value.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("False")>
        Public Property ViewGridMode As Boolean
            Get
                Return CBool(Me(NameOf(ViewGridMode)))
            End Get
            Set(value As Boolean)
                Me(NameOf(ViewGridMode)) = value
            End Set
        End Property

        <UserScopedSetting, DefaultSettingValue("Normal")>
        Public Property MainWindowState As WindowState
            Get
                ' Kept as a WindowState member; a user with no saved value gets Normal.
                Return CType(Me(NameOf(MainWindowState)), WindowState)
            End Get
            Set(value As WindowState)
                Me(NameOf(MainWindowState)) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming the module.
    ''' </summary>
    <HideModuleName>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                ' Every access returns the same shared instance.
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace

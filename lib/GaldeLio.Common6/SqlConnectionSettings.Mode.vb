Namespace GaldeLio.Common6
    Partial Public Class SqlConnectionSettings
        ''' <summary>Whether the connection is edited by its parts (server, login) or as a connection string.</summary>
        Public Enum SettingsModeEnum
            Guided
            ConnectionString
        End Enum

        Public Property SettingsMode As SettingsModeEnum

        ''' <summary>The connection string is made from the parts whenever it is read, so it already holds them.</summary>
        Public Sub UpdateConnectionString()
        End Sub

        ''' <summary>The server and how it is logged in to, for messages.</summary>
        Public ReadOnly Property Description As String
            Get
                Return If(AuthenticationMode = AuthenticationModeEnum.Windows, $"{ServerNameInstance} (Windows login)", $"{ServerNameInstance} ({LoginName})")
            End Get
        End Property
    End Class
End Namespace

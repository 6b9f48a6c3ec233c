Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>How OpenDatabaseAsync opens a database: whether its settings are read, and whether failures are shown.</summary>
    Public Class OpenDatabaseParams
        Public Property ReadSettings As Boolean
        Public Property SilentMode As Boolean

        Public Sub New(readSettings As Boolean, silentMode As Boolean)
            Me.ReadSettings = readSettings
            Me.SilentMode = silentMode
        End Sub
    End Class
End Namespace

Namespace GaldeLio.Common6
    ''' <summary>
    ''' Whether usage metrics may be sent: the IsEnabled value under SOFTWARE\GaldeLio\Metrics, for the
    ''' whole computer when set there, otherwise for the user.
    ''' </summary>
    Public Class MetricsSettings
        Public Enum IsEnabledEnum
            Disabled = 0
            Enabled = 1
        End Enum

        Friend Const METRICS_KEY As String = "SOFTWARE\GaldeLio\Metrics"

        Public Property IsEnabled As IsEnabledEnum
        Public Property IsLocalMachineSetting As Boolean

        Friend Sub New()
            Dim machine = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, METRICS_KEY, "IsEnabled", -1)
            IsLocalMachineSetting = machine <> -1
            IsEnabled = CType(If(IsLocalMachineSetting, machine, BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_CURRENT_USER, METRICS_KEY, "IsEnabled", IsEnabledEnum.Enabled)), IsEnabledEnum)
        End Sub
    End Class

    Partial Public Class Metrics
        Public Shared ReadOnly Property Settings As New MetricsSettings
    End Class
End Namespace


Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        ''' <summary>Where an older version looked for updates (kept in the shared registry key).</summary>
        Public Enum LegacySoftwareUpdatesSourceEnum
            NotSet
            Daily
            Never
        End Enum

        ''' <summary>The older version's update choice, taken over once when the update settings are first made.</summary>
        Public Shared Function GetLegacyUpdateSource() As LegacySoftwareUpdatesSourceEnum
            Return CType(ReadDWord(HiveConstants.HKEY_CURRENT_USER, SharedHkcuRegistryKey, "SoftwareUpdatesSource", 0), LegacySoftwareUpdatesSourceEnum)
        End Function
    End Class
End Namespace

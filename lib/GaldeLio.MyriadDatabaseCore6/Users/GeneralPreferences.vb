Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's colour themes for the playout and schedule programs.</summary>
    Public Class GeneralPreferences
        Public Property PlayoutTheme As GaldeLio.Common6.UI.TelerikMethods.ThemeEnum = GaldeLio.Common6.UI.TelerikMethods.ThemeEnum.Dark
        Public Property ScheduleTheme As GaldeLio.Common6.UI.TelerikMethods.ThemeEnum = GaldeLio.Common6.UI.TelerikMethods.ThemeEnum.Dark
        Public Property HideOSWarningMessage As Boolean
    End Class
End Namespace

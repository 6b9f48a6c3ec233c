Imports System.Collections.ObjectModel
Imports System.Windows

Namespace GaldeLio.Common6.UI
    Partial Public Class TelerikMethods
        Public Enum ThemeEnum
            Light
            Dark
            MyriadGreen
            Windows8Touch
        End Enum

        Public Property Theme As ThemeEnum

        ''' <summary>Records the theme the windows use; the dark theme opens them on a dark background.</summary>
        Public Shared Sub SetTheme(theme As ThemeEnum, dictionaries As Collection(Of ResourceDictionary))
            Current.Theme = theme
            Current.IsDarkTheme = theme = ThemeEnum.Dark
        End Sub
    End Class
End Namespace

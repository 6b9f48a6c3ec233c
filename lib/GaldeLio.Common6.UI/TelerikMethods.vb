Namespace GaldeLio.Common6.UI
    ''' <summary>The theme the programs' windows are drawn in.</summary>
    Public Class TelerikMethods
        Public Shared ReadOnly Property Current As New TelerikMethods

        ''' <summary>True while a dark theme is applied; the windows then open on a dark background.</summary>
        Public Property IsDarkTheme As Boolean
    End Class
End Namespace

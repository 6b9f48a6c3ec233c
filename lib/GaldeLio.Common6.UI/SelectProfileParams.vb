Namespace GaldeLio.Common6.UI
    ''' <summary>The profile SelectProfileWindow starts with, and the one chosen.</summary>
    Public Class SelectProfileParams
        Public Property SelectedProfileName As String
    End Class
End Namespace

Namespace GaldeLio.Common6.UI
    ''' <summary>What SelectDatabaseWindow starts with and whether a name may be typed in.</summary>
    Public Class SelectDatabaseParams
        Public Property SelectedDatabase As String
        Public Property AllowEditing As Boolean
    End Class
End Namespace

Namespace GaldeLio.Common6.UI
    Partial Public Class SelectProfileParams
        ''' <summary>The profiles may be added, renamed or removed in the window.</summary>
        Public Property AllowEditing As Boolean
        Public Property ShowOkCancelButtons As Boolean = True
    End Class
End Namespace

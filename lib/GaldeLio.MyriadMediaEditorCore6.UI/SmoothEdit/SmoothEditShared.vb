Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    ''' <summary>What the media editors share.</summary>
    Public NotInheritable Class SmoothEditShared
        Private Sub New()
        End Sub

        ''' <summary>The title a new item is given until it is named.</summary>
        Public Const NewMediaString As String = "New media"
    End Class
End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaList
        ''' <summary>Each item plays only its hook (items without one play whole).</summary>
        Public Property HookMode As Boolean

        Public Sub AddItem(item As MediaItem)
            AddItem(New MediaListItem With {.MediaItem = item})
        End Sub
    End Class
End Namespace

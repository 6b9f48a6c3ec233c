Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's choices for working with media items.</summary>
    Public Class MediaItemPreferences
        Public Property HomeItemMediaId As Integer
        ''' <summary>The Media ID of the item the user last made.</summary>
        Public Property MostRecentNewMediaItemId As Integer
        Public Property AllowMoveByDragDrop As Boolean
        Public Property PromptDeleteAfterImport As Boolean = True
        Public Property PreviewItemsOnDoubleClick As Boolean
        Public Property PromptShowInExplorerAfterExport As Boolean = True
    End Class
End Namespace

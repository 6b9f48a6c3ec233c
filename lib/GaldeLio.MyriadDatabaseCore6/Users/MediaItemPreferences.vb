Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's choices for working with media items.</summary>
    Public Class MediaItemPreferences
        Public Property HomeItemMediaId As Integer
        Public Property AllowMoveByDragDrop As Boolean
        Public Property PromptDeleteAfterImport As Boolean = True
        Public Property PreviewItemsOnDoubleClick As Boolean
        Public Property PromptShowInExplorerAfterExport As Boolean = True
        ''' <summary>The id of the last new item the user made (the quick recorder's next id follows it).</summary>
        Public Property MostRecentNewMediaItemId As Integer
    End Class
End Namespace

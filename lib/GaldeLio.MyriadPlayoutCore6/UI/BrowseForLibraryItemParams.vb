Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>How the library is browsed for an item (the program passes it on unchanged).</summary>
    Public Class BrowseForLibraryItemParams
    End Class
End Namespace

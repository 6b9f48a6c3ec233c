Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaList
        ''' <summary>Whether the list follows changes to its items (the pad's list does).</summary>
        Public Property ObserveItemChanges As Boolean
    End Class
End Namespace

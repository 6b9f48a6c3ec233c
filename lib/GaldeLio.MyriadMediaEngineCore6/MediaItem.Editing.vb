Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaItem
        ''' <summary>The item's own identity, given once it is first saved.</summary>
        Public Property Guid As Guid
        ''' <summary>The colour the item's text is shown in (as BackColor, its background).</summary>
        Public Property TextColor As Object
        ''' <summary>The category the item was filed under when it was brought in.</summary>
        Public Property IngestCategoryName As String = ""
        ''' <summary>Set while the item has edits not yet saved.</summary>
        Public Property IsEdited As Boolean

        ''' <summary>A copy of the item and all it holds (timings, loops, notes...), sharing nothing with it.</summary>
        Public Function DeepCopy() As MediaItem
            Dim settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto, .ReferenceLoopHandling = ReferenceLoopHandling.Ignore}
            Return JsonConvert.DeserializeObject(Of MediaItem)(JsonConvert.SerializeObject(Me, settings), settings)
        End Function
    End Class
End Namespace

Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadMedia
        Partial Public Class ImportMediaFileSettings
            Public Property ForceItemType As MediaItemTypes?
            ''' <summary>The part of the file that plays.</summary>
            Public Property ForceMediaLength As MediaTiming
            Public Property ForceEnding As MediaEndingEnum?
            Public Property ForceNotes As List(Of MediaNote)
            Public Property ForceAttributes As List(Of ItemAttribute)

            ''' <summary>Adds the attribute in the next free slot of its station and kind.</summary>
            Public Sub AddForceAttribute(attribute As StationAttribute)
                Dim item = attribute.ToItemAttribute
                ' The new index is one past the highest index already used for the same station
                ' and attribute type, so gaps are not reused. With indices 1 and 3 present, the
                ' new one is 4. With no match, DefaultIfEmpty(0) gives 0 and the index is 1. While
                ' ForceAttributes is still Nothing, the index from ToItemAttribute is kept.
                If ForceAttributes IsNot Nothing Then item.AttributeIndex = ForceAttributes.Where(Function(a) a.StationId = item.StationId AndAlso a.AttributeType = item.AttributeType).Select(Function(a) a.AttributeIndex).DefaultIfEmpty(0).Max + 1
                AddForceAttribute(item)
            End Sub

            Public Sub AddForceAttribute(attribute As ItemAttribute)
                ' The list is created on first use. A new settings object can take attributes
                ' through either overload without setting ForceAttributes first.
                If ForceAttributes Is Nothing Then ForceAttributes = New List(Of ItemAttribute)
                ForceAttributes.Add(attribute)
            End Sub
        End Class
    End Class
End Namespace

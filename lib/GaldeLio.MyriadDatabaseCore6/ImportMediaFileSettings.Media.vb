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

            Public Sub AddForceAttribute(attribute As StationAttribute)
                If ForceAttributes Is Nothing Then ForceAttributes = New List(Of ItemAttribute)
                ForceAttributes.Add(attribute.ToItemAttribute)
            End Sub
        End Class
    End Class
End Namespace

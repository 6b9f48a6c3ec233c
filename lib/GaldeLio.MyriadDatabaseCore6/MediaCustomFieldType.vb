Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A field of a media item that imported values can be written to: one of the item's own
    ''' fields (Id below 0) or a custom field of the database (table MediaCustomFieldTypes).
    ''' </summary>
    Public Class MediaCustomFieldType
        Public Property Id As Integer
        Public Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace

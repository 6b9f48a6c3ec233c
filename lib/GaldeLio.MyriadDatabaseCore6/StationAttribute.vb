Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A named attribute (category, type, gender...) of a station that media items carry, kept in
    ''' the StationAttributes table.
    ''' </summary>
    Partial Public Class StationAttribute
        Public Property StationId As Integer
        Public Property AttributeNumber As Integer
        Public Property Description As String
        Public Property BackColor As System.Drawing.Color
        Public ReadOnly Property Aliases As New List(Of String)

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's choices for the layout windows.</summary>
    Public Class LayoutPreferences
        Public Property SelectTabOnDragOver As Boolean = True
        Public Property ShowLargeFonts As Boolean
        Public Property ShowLargeTabHeaders As Boolean

        ''' <summary>The layout the user last chose, by computer and program.</summary>
        <Xml.Serialization.XmlIgnore>
        Public ReadOnly Property SelectedLayoutNames As New Dictionary(Of String, String)

        ''' <summary>SelectedLayoutNames as kept in the preferences file.</summary>
        <Xml.Serialization.XmlArray("selectedLayoutNames")>
        Public Property SelectedLayoutNameItems As SelectedLayoutName()
            Get
                Return SelectedLayoutNames.Select(Function(p) New SelectedLayoutName With {.Key = p.Key, .Name = p.Value}).ToArray
            End Get
            Set(value As SelectedLayoutName())
                SelectedLayoutNames.Clear()
                If value IsNot Nothing Then Array.ForEach(value, Sub(p) SelectedLayoutNames(p.Key) = p.Name)
            End Set
        End Property

        Public Class SelectedLayoutName
            Public Property Key As String
            Public Property Name As String
        End Class
    End Class
End Namespace

' Stand-in for Telerik's property grid entry: the property of the edited object it shows.
Namespace Telerik.Windows.Controls.Data.PropertyGrid
    Public Class PropertyDefinition
        Public Property SourceProperty As System.ComponentModel.PropertyDescriptor
    End Class
End Namespace

' Stand-in for Telerik's RadGridView: a plain WPF data grid; the group panel, filtering and
' group expansion are not offered.
Namespace Telerik.Windows.Controls
    Public Class RadGridView
        Inherits DataGrid

        Public Property ShowGroupPanel As Boolean
        Public Property IsFilteringAllowed As Boolean
        Public Property AutoExpandGroups As Boolean
    End Class
End Namespace

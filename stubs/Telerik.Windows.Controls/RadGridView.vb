' Stand-in for Telerik's RadGridView: a plain WPF data grid; the group panel is not offered.
Namespace Telerik.Windows.Controls
    Public Class RadGridView
        Inherits DataGrid

        Public Property ShowGroupPanel As Boolean
    End Class
End Namespace

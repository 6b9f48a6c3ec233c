' Stand-in for Telerik's GridViewDataColumn: a plain WPF text column bound through DataMemberBinding.
Imports System.Windows.Data

Namespace Telerik.Windows.Controls
    Public Class GridViewDataColumn
        Inherits DataGridTextColumn

        Public Property DataMemberBinding As BindingBase
            Get
                Return Binding
            End Get
            Set(value As BindingBase)
                Binding = value
            End Set
        End Property
    End Class
End Namespace

Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    Partial Public Class SmoothEditViewModel
        ''' <summary>Raised when the item becomes edited or its edits are saved or dropped.</summary>
        Public Event IsEditedChanged(sender As SmoothEditViewModel, edited As Boolean)

        Private _IsEdited As Boolean
        Public Property IsEdited As Boolean
            Get
                Return _IsEdited
            End Get
            Set(value As Boolean)
                If value = _IsEdited Then Return
                _IsEdited = value
                RaiseEvent IsEditedChanged(Me, value)
            End Set
        End Property

        ''' <summary>Set while the item is read in, when changes are not edits.</summary>
        Public Property IsLoading As Boolean
        Public Property StationId As Integer
        Public Property AttributesStationId As Integer
    End Class
End Namespace

''' <summary>
''' Wraps an enum value for display in a list or combo box, working out its text and rank once, in
''' the constructor, through EnumFunctions. The caption is the value's Description attribute, or
''' else its name, and ToString returns it. The rank is the value's EnumOrder attribute, or else its
''' numeric value. CompareTo sorts items ascending by rank, so ranks 2 and 5 give -1.
''' </summary>
Public Class EnumComboItem
    Implements IComparable(Of EnumComboItem)
    Public ReadOnly Property Caption() As String
        Get
            Return _Caption
        End Get
    End Property

    Public ReadOnly Property EnumValue As [Enum]
        Get
            Return _EnumValue
        End Get
    End Property

    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _SortOrder
        End Get
    End Property

    Private ReadOnly _Caption As String = ""
    Private ReadOnly _EnumValue As [Enum]
    Private _SortOrder As Integer

    Public Sub New(newType As [Enum])
        _EnumValue = newType
        _Caption = EnumFunctions.GetEnumDescription(Me.EnumValue)
        _SortOrder = EnumFunctions.GetEnumOrder(Me.EnumValue)
    End Sub

    Public Overrides Function ToString() As String
        Return _Caption
    End Function

    Public Function CompareTo(other As EnumComboItem) As Integer Implements IComparable(Of EnumComboItem).CompareTo
        If other.SortOrder < Me._SortOrder Then
            Return 1
        ElseIf other.SortOrder > Me._SortOrder Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class

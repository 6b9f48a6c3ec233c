Imports System.ComponentModel
Imports GaldeLio.MyriadUpgradeUtility6

Public Class EnumFunctionsTests

    Public Enum MixerKind
        ''' <summary>
        ''' EnumOrder, not the numeric value, decides the sort: B (order 5) comes before A (order
        ''' 20) even though 11 is greater than 1.
        ''' </summary>
        <Description("Console A")> <EnumFunctions.EnumOrder(Order:=20)> A = 1
        <Description("Console B")> <EnumFunctions.EnumOrder(Order:=5)> B = 11
        C = 7
    End Enum

    <Fact>
    Public Sub ComboItemsTakeDescriptionsAndSortByEnumOrder()
        ' C has no Description, so its item shows the member name; OrderBy uses the items' own
        ' comparison, not the enum values.
        Dim items = [Enum].GetValues(GetType(MixerKind)).Cast(Of MixerKind).Select(Function(m) New EnumComboItem(m)).OrderBy(Function(m) m).ToList
        Assert.Equal({"Console B", "C", "Console A"}, items.Select(Function(i) i.ToString).ToArray)
        Assert.Equal(MixerKind.B, items(0).EnumValue)
        Assert.Equal("Console A", EnumFunctions.EnumDescription(MixerKind.A))
    End Sub

    <Fact>
    Public Sub UndeclaredValueHasNoDescriptionAndSortsFirst()
        Dim undeclared = CType(99, MixerKind)
        Assert.Equal("", undeclared.EnumDescription)
        Assert.Equal(-1, undeclared.GetEnumOrder)
        ' A type that is not an enum gives no pairs rather than an error.
        Assert.Empty(GetType(String).EnumToKeyValuePairs)
    End Sub
End Class

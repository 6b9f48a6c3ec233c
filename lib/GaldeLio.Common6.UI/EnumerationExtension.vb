Imports System.ComponentModel
Imports System.Windows.Markup

Namespace GaldeLio.Common6.UI
    ''' <summary>XAML markup listing an enum's members, each with its value and description, for a combo box.</summary>
    Public Class EnumerationExtension
        Inherits MarkupExtension

        Public Property EnumType As Type

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return [Enum].GetValues(EnumType).Cast(Of [Enum]).Select(Function(v) New EnumerationMember(v)).ToArray
        End Function

        ''' <summary>An enum value and its description (its Description attribute, else its name).</summary>
        Public Class EnumerationMember
            Public ReadOnly Property Value As Object
            Public ReadOnly Property Description As String

            Public Sub New(value As [Enum])
                Me.Value = value
                Dim field = value.GetType.GetField(value.ToString)
                Dim attribute = If(field Is Nothing, Nothing, CType(System.Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
                Description = If(attribute?.Description, value.ToString)
            End Sub
        End Class
    End Class
End Namespace

Imports System.Windows.Markup

Namespace GaldeLio.Common6.UI
    ''' <summary>
    ''' XAML markup for a text by key, {LocText Key,Type=Group}: the English text, which is the
    ''' key's own words ("Home", "Record"), whatever group of texts it belongs to.
    ''' </summary>
    Public Class LocText
        Inherits MarkupExtension

        Public Property Key As String
        ''' <summary>The group the key belongs to (General, Functions...).</summary>
        Public Property Type As String

        Public Sub New()
        End Sub

        Public Sub New(key As String)
            Me.Key = key
        End Sub

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Key
        End Function
    End Class
End Namespace

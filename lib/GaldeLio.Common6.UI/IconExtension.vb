Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace GaldeLio.Common6.UI
    ''' <summary>
    ''' XAML markup for a menu or button icon: an image of the application's resource named by
    ''' ThemedSizedImageTarget, else by Source; no icon when the application has no such image.
    ''' </summary>
    Public Class IconExtension
        Inherits MarkupExtension

        Public Property Source As String
        Public Property ThemedSizedImage As String
        Public Property ThemedSizedImageTarget As String

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Dim key = If(String.IsNullOrEmpty(ThemedSizedImageTarget), Source, ThemedSizedImageTarget)
            Dim image = If(key Is Nothing, Nothing, TryCast(Application.Current?.TryFindResource(key), ImageSource))
            Return If(image Is Nothing, Nothing, New Image With {.Source = image, .Width = 16, .Height = 16})
        End Function
    End Class
End Namespace

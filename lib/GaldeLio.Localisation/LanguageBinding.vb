Imports System.Windows.Markup

Namespace GaldeLio.Localisation
    ''' <summary>
    ''' XAML markup for a translated text: {LanguageBinding KeyText} gives the text of that key of
    ''' the general resources, or the key itself when there is none.
    ''' </summary>
    Public Class LanguageBinding
        Inherits MarkupExtension

        Public Property Key As String

        Public Sub New()
        End Sub

        Public Sub New(key As String)
            Me.Key = key
        End Sub

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return If(My.Resources.GeneralResources.ResourceManager.GetString(Key, My.Resources.GeneralResources.Culture), Key)
        End Function
    End Class
End Namespace

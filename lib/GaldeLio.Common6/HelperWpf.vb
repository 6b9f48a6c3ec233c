Imports System.Windows
Imports System.Windows.Markup

Namespace GaldeLio.Common6
    ''' <summary>WPF helpers shared by the programs' windows.</summary>
    Public Module HelperWpf
        ''' <summary>WPF formats bound values as en-US unless Language is set to the user's culture.</summary>
        Public Sub SetFrameworkElementCulture(element As FrameworkElement)
            element.Language = XmlLanguage.GetLanguage(Globalization.CultureInfo.CurrentCulture.IetfLanguageTag)
        End Sub
    End Module
End Namespace

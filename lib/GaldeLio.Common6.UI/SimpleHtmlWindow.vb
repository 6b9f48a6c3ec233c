Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Common6.UI
    ''' <summary>A window showing a page of HTML (a script, a help page) read from text or a file.</summary>
    Public Class SimpleHtmlWindow
        Inherits Window

        Private ReadOnly _Browser As New WebBrowser

        ''' <summary>The name of the file shown, without its folder and extension.</summary>
        Public Property FileTitle As String = ""

        Public Sub New()
            Width = 700
            Height = 600
            Content = _Browser
        End Sub

        Public Sub SetText(html As String)
            _Browser.NavigateToString(If(String.IsNullOrEmpty(html), "<html></html>", html))
        End Sub

        Public Sub LoadFromFile(filename As String)
            If File.Exists(filename) Then SetText(File.ReadAllText(filename))
        End Sub

        Public Sub EnsureWindowIsOnScreen()
            HelperWpf.EnsureWindowIsOnScreen(Me)
        End Sub

        Public Sub CenterOverElement(element As FrameworkElement)
            HelperWpf.CenterOverElement(Me, element)
        End Sub
    End Class
End Namespace

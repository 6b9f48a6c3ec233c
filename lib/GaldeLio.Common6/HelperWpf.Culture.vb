Imports System.Globalization
Imports System.Threading
Imports System.Windows

Namespace GaldeLio.Common6
    Partial Public Module HelperWpf
        ''' <summary>The program runs in the culture named (e.g. "en-GB", from /culture=): its threads and WPF's bindings.</summary>
        Public Sub SetApplicationDefaultCulture(cultureName As String)
            Dim culture = CultureInfo.GetCultureInfo(cultureName)
            Thread.CurrentThread.CurrentCulture = culture
            Thread.CurrentThread.CurrentUICulture = culture
            CultureInfo.DefaultThreadCurrentCulture = culture
            CultureInfo.DefaultThreadCurrentUICulture = culture
        End Sub

        ''' <summary>Shows the error and puts its text on the clipboard, so it can be passed on.</summary>
        Public Sub ShowMessageBoxCopyError(message As String, caption As String)
            Try
                Clipboard.SetText(message)
            Catch ex As Exception
            End Try
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub
    End Module
End Namespace

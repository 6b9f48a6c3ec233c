Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Markup

Namespace GaldeLio.Common6
    ''' <summary>
    ''' Window helpers: culture for bindings, the title bar's control boxes and single windows.
    ''' </summary>
    Partial Public Module HelperWpf
        ''' <summary>WPF formats bound values as en-US unless Language is set to the user's culture.</summary>
        Public Sub SetFrameworkElementCulture(element As FrameworkElement)
            element.Language = XmlLanguage.GetLanguage(Globalization.CultureInfo.CurrentCulture.IetfLanguageTag)
        End Sub

        <DllImport("user32.dll")>
        Private Function GetWindowLong(hWnd As IntPtr, index As Integer) As Integer
        End Function

        <DllImport("user32.dll")>
        Private Function SetWindowLong(hWnd As IntPtr, index As Integer, value As Integer) As Integer
        End Function

        ''' <summary>Removes the system menu, and so the minimise, maximise and close boxes.</summary>
        Public Sub RemoveWindowControlBoxes(window As Window)
            Const GWL_STYLE As Integer = -16, WS_SYSMENU As Integer = &H80000
            Dim handle = New WindowInteropHelper(window).Handle
            SetWindowLong(handle, GWL_STYLE, GetWindowLong(handle, GWL_STYLE) And Not WS_SYSMENU)
        End Sub

        ''' <summary>The open window of type T whose Tag equals tag ("" matches any), or Nothing.</summary>
        Public Function GetExistingWindow(Of T As Window)(tag As String) As T
            For Each w In Application.Current.Windows.OfType(Of T)
                If tag = "" OrElse Equals(w.Tag, tag) Then Return w
            Next
            Return Nothing
        End Function
    End Module
End Namespace

Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media

Namespace GaldeLio.Common6.UI
    ''' <summary>
    ''' Paints a window's native surface dark before WPF draws it, so a dark-themed window does not
    ''' flash white while it opens or resizes.
    ''' </summary>
    Public Class BackgroundColourManager
        Public Shared ReadOnly Property DarkBackgroundColour As Color = Color.FromRgb(&H25, &H25, &H26)

        ''' <summary>Call from OnSourceInitialized, once the window has its handle.</summary>
        Public Shared Sub HookWindowForBackground(window As Window)
            Dim source = TryCast(PresentationSource.FromVisual(window), HwndSource)
            If source Is Nothing Then Return
            EnterMethod2(CommonUIShared.DebugMode, window.GetType.Name)
            source.CompositionTarget.BackgroundColor = DarkBackgroundColour
        End Sub
    End Class
End Namespace

Imports System.Windows

Namespace GaldeLio.Common6
    Partial Public Module HelperWpf
        ''' <summary>Moves (and if need be shrinks) the window so that it lies within the visible desktop.</summary>
        Public Sub EnsureWindowIsOnScreen(window As Window)
            If window Is Nothing Then Return
            Dim left = SystemParameters.VirtualScreenLeft, top = SystemParameters.VirtualScreenTop
            Dim width = SystemParameters.VirtualScreenWidth, height = SystemParameters.VirtualScreenHeight
            If window.Width > width Then window.Width = width
            If window.Height > height Then window.Height = height
            window.Left = Math.Max(left, Math.Min(window.Left, left + width - window.Width))
            window.Top = Math.Max(top, Math.Min(window.Top, top + height - window.Height))
        End Sub
    End Module
End Namespace

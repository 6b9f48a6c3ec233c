Imports System.Windows

Namespace GaldeLio.Common6
    Partial Public Module HelperWpf
        ''' <summary>Places the window over the middle of the element (a window or a control in one).</summary>
        Public Sub CenterOverElement(window As Window, element As FrameworkElement)
            Dim topLeft = element.PointToScreen(New Point(0, 0))
            window.WindowStartupLocation = WindowStartupLocation.Manual
            window.Left = topLeft.X + (element.ActualWidth - window.Width) / 2
            window.Top = topLeft.Y + (element.ActualHeight - window.Height) / 2
        End Sub

        ''' <summary>The window can be minimised but not maximised or resized.</summary>
        Public Sub DisableMaximizeButton(window As Window)
            window.ResizeMode = ResizeMode.CanMinimize
        End Sub
    End Module
End Namespace

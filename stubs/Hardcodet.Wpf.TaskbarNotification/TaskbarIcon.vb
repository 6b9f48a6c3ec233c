' Stand-in for Hardcodet.NotifyIcon.Wpf's TaskbarIcon: a tray icon with a tool tip, a context menu
' and balloon tips. It holds only the members this code base uses; no icon is put in a tray here,
' and a balloon tip is kept as the text last shown.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media

<Assembly: XmlnsDefinition("http://www.hardcodet.net/taskbar", "Hardcodet.Wpf.TaskbarNotification")>

Namespace Hardcodet.Wpf.TaskbarNotification
    Public Enum BalloonIcon
        None
        Info
        Warning
        [Error]
    End Enum

    Public Class TaskbarIcon
        Inherits FrameworkElement
        Implements IDisposable

        Public Shared ReadOnly IconSourceProperty As DependencyProperty = DependencyProperty.Register(NameOf(IconSource), GetType(ImageSource), GetType(TaskbarIcon))
        Public Shared ReadOnly ToolTipTextProperty As DependencyProperty = DependencyProperty.Register(NameOf(ToolTipText), GetType(String), GetType(TaskbarIcon))

        Public Property IconSource As ImageSource
            Get
                Return CType(GetValue(IconSourceProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(IconSourceProperty, value)
            End Set
        End Property

        Public Property ToolTipText As String
            Get
                Return CStr(GetValue(ToolTipTextProperty))
            End Get
            Set(value As String)
                SetValue(ToolTipTextProperty, value)
            End Set
        End Property

        ''' <summary>The title and text of the balloon tip shown now; Nothing when none is shown.</summary>
        Public ReadOnly Property BalloonTip As Tuple(Of String, String, BalloonIcon)

        Public Sub ShowBalloonTip(title As String, message As String, symbol As BalloonIcon)
            _BalloonTip = Tuple.Create(title, message, symbol)
        End Sub

        Public Sub HideBalloonTip()
            _BalloonTip = Nothing
        End Sub

        Public Sub ResetBalloonCloseTimer()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            HideBalloonTip()
            Visibility = Visibility.Collapsed
        End Sub
    End Class
End Namespace

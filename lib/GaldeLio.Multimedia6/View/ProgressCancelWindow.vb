Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Multimedia6.View
    ''' <summary>
    ''' A small window that shows the progress of a long copy or scan: a primary and a secondary
    ''' message, each with its bar (moving without end when indeterminate), and a cancel button.
    ''' </summary>
    Public Class ProgressCancelWindow
        Inherits Window

        ''' <summary>
        ''' Built once, stacked in this order by the constructor, and read and written directly by
        ''' the properties below.
        ''' </summary>
        Private ReadOnly _PrimaryTitle As New TextBlock With {.FontWeight = FontWeights.Bold}
        Private ReadOnly _PrimaryMessage As New TextBlock
        ''' <summary>
        ''' A Maximum of 100 matches the percentages that progress events carry.
        ''' </summary>
        Private ReadOnly _PrimaryBar As New ProgressBar With {.Height = 16, .Maximum = 100}
        Private ReadOnly _SecondaryMessage As New TextBlock
        Private ReadOnly _SecondaryBar As New ProgressBar With {.Height = 16, .Maximum = 100}
        ''' <summary>
        ''' IsCancel makes Escape press this button too, so Escape also sets IsCancelled.
        ''' </summary>
        Private ReadOnly _CancelButton As New Button With {.Content = "Cancel", .IsCancel = True, .HorizontalAlignment = HorizontalAlignment.Right, .Padding = New Thickness(12, 2, 12, 2)}

        Public Sub New()
            Width = 420
            ' The width is fixed and the height follows the content, so collapsing the cancel
            ' button shrinks the window.
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            ResizeMode = ResizeMode.NoResize
            Dim panel As New StackPanel With {.Margin = New Thickness(12)}
            For Each element As UIElement In {_PrimaryTitle, _PrimaryMessage, _PrimaryBar, _SecondaryMessage, _SecondaryBar, _CancelButton}
                panel.Children.Add(element)
            Next
            Content = panel
            ' The window neither closes nor stops anything itself, and nothing here resets the
            ' flag.
            AddHandler _CancelButton.Click, Sub() IsCancelled = True
        End Sub

        ''' <summary>Whether the user pressed Cancel; the next progress event then asks the work to stop.</summary>
        Public Property IsCancelled As Boolean

        ''' <summary>
        ''' These properties pass text straight to WPF controls, so they must be used on the
        ''' window's thread.
        ''' </summary>
        Public Property PrimaryCodeTitle As String
            Get
                Return _PrimaryTitle.Text
            End Get
            Set(value As String)
                _PrimaryTitle.Text = value
            End Set
        End Property

        Public Property PrimaryProgressMessage As String
            Get
                Return _PrimaryMessage.Text
            End Get
            Set(value As String)
                _PrimaryMessage.Text = value
            End Set
        End Property

        ''' <summary>
        ''' An indeterminate bar moves without showing Value; OnAudioScanProgress makes the primary
        ''' bar determinate on its first event.
        ''' </summary>
        Public Property PrimaryIndeterminate As Boolean
            Get
                Return _PrimaryBar.IsIndeterminate
            End Get
            Set(value As Boolean)
                _PrimaryBar.IsIndeterminate = value
            End Set
        End Property

        Public Property SecondaryProgressMessage As String
            Get
                Return _SecondaryMessage.Text
            End Get
            Set(value As String)
                _SecondaryMessage.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing here sets the secondary bar's Value, so only its indeterminate state can change.
        ''' </summary>
        Public Property SecondaryIndeterminate As Boolean
            Get
                Return _SecondaryBar.IsIndeterminate
            End Get
            Set(value As Boolean)
                _SecondaryBar.IsIndeterminate = value
            End Set
        End Property

        Public Property HasCancelButton As Boolean
            Get
                Return _CancelButton.Visibility = Visibility.Visible
            End Get
            Set(value As Boolean)
                ' Collapsed rather than Hidden, so the button takes no room when it is off.
                _CancelButton.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            End Set
        End Property

        ''' <summary>Shows a scan's progress (on the window's thread) and passes Cancel on to it.</summary>
        Public Sub OnAudioScanProgress(sender As Object, e As CopyAudioFileBase.ProgressCancelEventArgs)
            ' e.Cancel is set on the raising thread before the handler returns, because the raiser
            ' reads it just after RaiseEvent; once cancelled, every later event is cancelled too.
            If IsCancelled Then e.Cancel = True
            ' The bar update is queued with InvokeAsync, so the scanning thread does not wait for
            ' the window's thread.
            Dispatcher.InvokeAsync(Sub()
                                       _PrimaryBar.IsIndeterminate = False
                                       _PrimaryBar.Value = e.ProgressPercentage
                                   End Sub)
        End Sub
    End Class
End Namespace

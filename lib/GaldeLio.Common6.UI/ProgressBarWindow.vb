Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace GaldeLio.Common6.UI
    ''' <summary>Shows a job's progress: its caption, each action with a bar (or only the current one), and Cancel.</summary>
    Public Class ProgressBarWindow
        Inherits Window

        ''' <summary>
        ''' Set once by the constructor; the window's bindings and its Cancel button all use this
        ''' object.
        ''' </summary>
        Public ReadOnly Property Progress As ProgressClass

        Public Sub New()
            ' Without an argument, the window makes and owns a new ProgressClass.
            Me.New(New ProgressClass)
        End Sub

        Public Sub New(progress As ProgressClass)
            Me.Progress = progress
            Width = 460
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ' The progress object is the DataContext, so the path-only bindings below resolve
            ' against it.
            DataContext = progress
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            Dim caption As New TextBlock With {.FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 6)}
            caption.SetBinding(TextBlock.TextProperty, NameOf(ProgressClass.MultiLineCaption))
            panel.Children.Add(caption)
            ' The template is built in code, and each action is shown as its caption above its own
            ' bar.
            Dim template As New DataTemplate
            Dim item As New FrameworkElementFactory(GetType(StackPanel))
            Dim text As New FrameworkElementFactory(GetType(TextBlock))
            text.SetBinding(TextBlock.TextProperty, New Binding(NameOf(ProgressItem.Caption)))
            Dim bar As New FrameworkElementFactory(GetType(ProgressBar))
            ' A Double literal is needed because Height is a Double property, and a value of
            ' another type is not accepted.
            bar.SetValue(HeightProperty, 14.0)
            ' The bar keeps the default range of 0 to 100, so each action's Progress is read on
            ' that scale, for example 50 fills half the bar.
            bar.SetBinding(Primitives.RangeBase.ValueProperty, New Binding(NameOf(ProgressItem.Progress)))
            item.AppendChild(text)
            item.AppendChild(bar)
            template.VisualTree = item
            Dim actions As New ItemsControl With {.ItemTemplate = template}
            ' The action list follows the progress object's Actions, whatever that collection
            ' holds.
            actions.SetBinding(ItemsControl.ItemsSourceProperty, NameOf(ProgressClass.Actions))
            panel.Children.Add(actions)
            Dim cancel As New Button With {.Content = "Cancel", .MinWidth = 75, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            ' Cancel only cancels the token; stopping the job and closing the window are left to
            ' whatever watches that token.
            AddHandler cancel.Click, Sub() Me.Progress.CancellationTokenSource.Cancel()
            ' ShowCancel is read once, when the window loads, so later changes to it do not show
            ' or hide the button.
            AddHandler Loaded, Sub() cancel.Visibility = If(Me.Progress.ShowCancel, Visibility.Visible, Visibility.Collapsed)
            panel.Children.Add(cancel)
            Content = panel
        End Sub
    End Class
End Namespace

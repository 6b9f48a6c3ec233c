Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace GaldeLio.Common6.UI
    ''' <summary>The window of a SplashScreen: logo, product names and the current start-up action.</summary>
    Public Class SplashScreenWindow
        Inherits Window

        ''' <summary>
        ''' Friend so SplashScreen can set its text; it shares the grid cell with the names and sits
        ''' at the bottom.
        ''' </summary>
        Friend ReadOnly ActionText As New TextBlock With {.Foreground = Brushes.White, .Margin = New Thickness(20, 0, 20, 16), .VerticalAlignment = VerticalAlignment.Bottom}

        Friend Sub New(info As SplashScreen.SplashInfoClass)
            Width = 520
            Height = 300
            WindowStyle = WindowStyle.None
            ResizeMode = ResizeMode.NoResize
            ShowInTaskbar = False
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            ' An angle of 90 runs the gradient from ProductColorHigh at the top to ProductColorLow
            ' at the bottom.
            Background = New LinearGradientBrush(info.ProductColorHigh, info.ProductColorLow, 90)
            Dim grid As New Grid
            ' Added first, so it is drawn beneath the names, faint at 0.25 opacity and scaled to
            ' fit.
            If TypeOf info.UnderlayLogoImage Is ImageSource Then grid.Children.Add(New Image With {.Source = CType(info.UnderlayLogoImage, ImageSource), .Opacity = 0.25, .Stretch = Stretch.Uniform})
            Dim names As New StackPanel With {.Margin = New Thickness(20)}
            names.Children.Add(New TextBlock With {.Text = info.ProduceHeadline, .FontSize = 36, .Foreground = Brushes.White})
            names.Children.Add(New TextBlock With {.Text = info.ProductSubTitle, .FontSize = 20, .Foreground = Brushes.White})
            grid.Children.Add(names)
            grid.Children.Add(ActionText)
            Content = grid
        End Sub

        ''' <summary>Returns once the window is shown and drawn.</summary>
        Public Sub WaitForFadeInToComplete()
            ' An empty action at ApplicationIdle priority runs only after higher-priority work
            ' such as layout and rendering is done, so returning means the window has been drawn;
            ' a caller on another thread waits here.
            Dispatcher.Invoke(Sub()
                              End Sub, Threading.DispatcherPriority.ApplicationIdle)
        End Sub
    End Class
End Namespace

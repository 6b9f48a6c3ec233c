Imports System.Windows.Threading

Namespace Driver
    ''' <summary>Asks on the program's UI thread, in a small window of its own.</summary>
    Public Class DialogService
        Implements IDialogService

        ''' <summary>
        ''' The whole dialog is built and shown through Dispatcher.Invoke. A caller on any thread
        ''' therefore blocks until the user clicks a button, the window is closed, or the timeout
        ''' fires.
        ''' </summary>
        Public Function GetUserConfirmation(message As String, title As String, defaultYes As Boolean, showNo As Boolean, timeoutMilliseconds As Integer, topMost As Boolean) As UserConfirmationResult Implements IDialogService.GetUserConfirmation
            Return System.Windows.Application.Current.Dispatcher.Invoke(
                Function()
                    ' This stays None unless a button is clicked, so closing from the title bar
                    ' and timing out both give None.
                    Dim result = UserConfirmationResult.None
                    Dim window As New Window With {.Title = title, .SizeToContent = SizeToContent.WidthAndHeight, .Topmost = topMost, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
                    Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
                    For Each answer In If(showNo, {UserConfirmationResult.Yes, UserConfirmationResult.No}, {UserConfirmationResult.Yes})
                        ' With defaultYes True, Yes is the default button (True = True). With
                        ' defaultYes False and showNo True, Yes gets False and No gets True (False
                        ' = False). With showNo False and defaultYes False, the lone Yes is not
                        ' the default, so Enter presses nothing.
                        Dim button As New Button With {.Content = answer.ToString, .MinWidth = 75, .Margin = New Thickness(6, 0, 0, 0), .IsDefault = (answer = UserConfirmationResult.Yes) = defaultYes}
                        AddHandler button.Click, Sub()
                                                     ' VB gives each For Each iteration its own answer
                                                     ' variable, so each button's handler records its own
                                                     ' answer.
                                                     result = answer
                                                     window.Close()
                                                 End Sub
                        buttons.Children.Add(button)
                    Next
                    Dim panel As New StackPanel With {.Margin = New Thickness(12)}
                    panel.Children.Add(New TextBlock With {.Text = message, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 500})
                    panel.Children.Add(buttons)
                    window.Content = panel
                    ' A zero or negative timeout starts no timer, so the dialog waits for the
                    ' user.
                    If timeoutMilliseconds > 0 Then
                        Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(timeoutMilliseconds)}
                        AddHandler timer.Tick, Sub()
                                                   ' The timer is stopped before closing, so it ticks
                                                   ' at most once.
                                                   timer.Stop()
                                                   window.Close()
                                               End Sub
                        timer.Start()
                    End If
                    ' ShowDialog runs a nested message loop on the UI thread. That loop is what
                    ' delivers the button clicks and the timer tick while Invoke waits.
                    window.ShowDialog()
                    Return result
                End Function)
        End Function
    End Class
End Namespace

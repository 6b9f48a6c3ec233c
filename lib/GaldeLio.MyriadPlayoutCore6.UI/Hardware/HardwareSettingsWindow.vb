Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6.UI.Hardware
    ''' <summary>
    ''' The hardware settings: the device connections and line assignments it is handed (copies of
    ''' the live ones), shown for the user to accept (OK) or drop (Cancel).
    ''' </summary>
    Public Class HardwareSettingsWindow
        Inherits Window

        Public ReadOnly Property DeviceConnections As New List(Of DeviceConnectionViewModel)
        Public ReadOnly Property LineAssignments As New List(Of HardwareManagerBase.LineAssignment)

        Sub New()
            Dim okButton As New Button With {.Content = "OK", .IsDefault = True}
            AddHandler okButton.Click, Sub() DialogResult = True
            Dim panel As New StackPanel
            panel.Children.Add(New ListBox With {.ItemsSource = DeviceConnections, .DisplayMemberPath = NameOf(DeviceConnectionViewModel.Description)})
            panel.Children.Add(New ListBox With {.ItemsSource = LineAssignments})
            panel.Children.Add(okButton)
            panel.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True})
            Content = panel
        End Sub
    End Class
End Namespace

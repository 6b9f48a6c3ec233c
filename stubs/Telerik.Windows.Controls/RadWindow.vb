' Stand-in for Telerik's RadWindow: its Confirm dialog is a WPF message box with OK and Cancel.
Namespace Telerik.Windows.Controls
    Public Class RadWindow
        Inherits Window

        Public Shared Function Confirm(content As String) As MessageBoxResult
            Return MessageBox.Show(content, Application.Current?.MainWindow?.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        End Function
    End Class
End Namespace

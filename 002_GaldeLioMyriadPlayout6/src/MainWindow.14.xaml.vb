Imports System.Windows

Partial Class MainWindow
    Inherits Window

End Class

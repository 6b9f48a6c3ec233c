Partial Friend Class MainWindow
    Inherits System.Windows.Window

#Region "Properties"
#End Region

End Class

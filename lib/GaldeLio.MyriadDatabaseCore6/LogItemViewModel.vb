Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A log item as the views show it.</summary>
    Public Class LogItemViewModel
        ''' <summary>The colours items are shown in when they have none of their own (WPF Color values).</summary>
        Public Shared Property DefaultBackColor As Object
        Public Shared Property DefaultTextColor As Object

        Public ReadOnly Property LogItem As LogItem

        Public Sub New(item As LogItem)
            LogItem = item
        End Sub
    End Class
End Namespace

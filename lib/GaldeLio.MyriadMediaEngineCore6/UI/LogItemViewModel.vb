Namespace GaldeLio.MyriadMediaEngineCore6.UI
    ''' <summary>An activity log entry as a window shows it.</summary>
    Public Class LogItemViewModel
        ''' <summary>The colours entries are shown in (WPF Color values).</summary>
        Public Shared Property DefaultBackColor As Object
        Public Shared Property DefaultTextColor As Object

        Public ReadOnly Property Item As Common6.AppLogItemStruct

        Public Sub New(item As Common6.AppLogItemStruct)
            Me.Item = item
        End Sub
    End Class
End Namespace

Namespace GaldeLio.Common6.UI
    Public Enum ToastIconTypeEnum
        None
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>A window that can show a short notice (a toast) to the user.</summary>
    Public Interface IToaster
        Sub ShowToast(title As String, text As String, icon As ToastIconTypeEnum)
        Sub HideToast()
    End Interface
End Namespace

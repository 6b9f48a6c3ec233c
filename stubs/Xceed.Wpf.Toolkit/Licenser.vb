' Stand-in for Xceed.Wpf.Toolkit.Licenser (the Xceed toolkit is not served): it keeps the key the
' program sets; the stand-in's controls have no licensed features to unlock.
Namespace Xceed.Wpf.Toolkit
    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace

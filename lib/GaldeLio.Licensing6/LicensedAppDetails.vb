Namespace GaldeLio.Licensing6
    ''' <summary>The licensed application, as the licence window shows and renews it.</summary>
    Public Class LicensedAppDetails
        Public Property AppProductId As Integer
        Public Property ApplicationTitle As String
        Public Property AppAssemblyName As String
    End Class
End Namespace

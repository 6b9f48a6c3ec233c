Namespace GaldeLio.Directory6
    ''' <summary>A person of the directory (table Contacts): known by its reference, logging in under LoginName.</summary>
    Public Class Contact
        Public Property Reference As Integer
        Public Property LoginName As String = ""
        Public Property Name As String = ""
        Public Property CompanyName As String = ""
    End Class
End Namespace

Namespace GaldeLio.Directory6
    ''' <summary>A person in the directory who can log in: login name, security group and login options (table Contacts).</summary>
    Public Class Contact
        Public Property Reference As Integer
        Public Property LoginName As String = ""
        Public Property Name As String = ""
        Public Property CompanyName As String = ""
        Public Property SecurityGroup As Integer = 1
        Public Property IsWindowsLogin As Boolean
        Public Property LoginDisableMFA As Boolean
        Public Property IsSystemAccount As Boolean

        ''' <summary>Copies this contact's details into another, such as a program's own user.</summary>
        Public Sub CloneInto(target As Contact)
            target.Reference = Reference
            target.LoginName = LoginName
            target.Name = Name
            target.CompanyName = CompanyName
            target.SecurityGroup = SecurityGroup
            target.IsWindowsLogin = IsWindowsLogin
            target.LoginDisableMFA = LoginDisableMFA
            target.IsSystemAccount = IsSystemAccount
        End Sub

        Public Overrides Function ToString() As String
            Return LoginName
        End Function
    End Class

    ''' <summary>A security group of the directory (table SecurityGroups); group 1 is every user, group 2 the administrators.</summary>
    Public Class SecurityGroup
        Public Property Reference As Integer
        Public Property Name As String = ""
    End Class
End Namespace

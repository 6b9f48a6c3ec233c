Namespace GaldeLio.Common6
    ''' <summary>
    ''' A database offered for selection: its caption, name, the connection string of its server
    ''' and what kind of database it is.
    ''' </summary>
    Public Class DatabaseDescription
        Public Enum DatabaseTypeEnum
            Unspecified = 0
            MyriadDatabase = 1
            Station4Database = 2
            Myriad6 = MyriadDatabase
            All = -1
            Myriad = MyriadDatabase
        End Enum

        Public Property Description As String
        Public Property DBName As String
        Public Property DBConnect As String
        Public Property DatabaseType As DatabaseTypeEnum

        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(Description), DBName, Description)
        End Function
    End Class
End Namespace

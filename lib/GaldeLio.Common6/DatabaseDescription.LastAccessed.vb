Namespace GaldeLio.Common6
    Partial Public Class DatabaseDescription
        ''' <summary>When a program last used the database (Date.MinValue when unknown).</summary>
        Public Property LastAccessedDateTime As Date
    End Class
End Namespace

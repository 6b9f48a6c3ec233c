' Stand-in for OLE's standard font (stdole, a Windows COM type), as the audio editor's scales take it.
Namespace stdole
    Public Class StdFont
        Public Property Name As String
        Public Property Size As Decimal
    End Class
End Namespace

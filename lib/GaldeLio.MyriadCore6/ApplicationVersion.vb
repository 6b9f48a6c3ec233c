Namespace GaldeLio.MyriadCore6.CoreClasses
    ''' <summary>The versions a Myriad program reports about itself.</summary>
    Public Class ApplicationVersion
        Public Property AssemblyVersion As Version
        Public Property InformationVersion As String
        Public Property FileVersion As String
    End Class
End Namespace

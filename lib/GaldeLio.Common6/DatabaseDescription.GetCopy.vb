Namespace GaldeLio.Common6
    Partial Public Class DatabaseDescription
        ''' <summary>A separate copy, which may be changed (e.g. its connection string blanked) without touching this one.</summary>
        Public Function GetCopy() As DatabaseDescription
            Return CType(MemberwiseClone(), DatabaseDescription)
        End Function
    End Class
End Namespace

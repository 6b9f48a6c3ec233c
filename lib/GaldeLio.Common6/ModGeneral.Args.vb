Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>The value of a "/Name=value" command-line argument (the name compared ignoring case); "" when absent.</summary>
        Public Function GetArgStringSection(args As String(), name As String) As String
            Dim prefix = name & "="
            Dim arg = args?.FirstOrDefault(Function(a) a.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase))
            Return If(arg Is Nothing, "", arg.Substring(prefix.Length).Trim(""""c))
        End Function
    End Module
End Namespace

Namespace GaldeLio.Common6
    Partial Public Module ___BRDebug
        ''' <summary>Writes a formatted debug line (String.Format of format and args).</summary>
        Public Sub AppendDebug(format As String, ParamArray args() As Object)
            Append2(DebugMode.Debug, String.Format(Globalization.CultureInfo.InvariantCulture, format, args))
        End Sub
    End Module
End Namespace

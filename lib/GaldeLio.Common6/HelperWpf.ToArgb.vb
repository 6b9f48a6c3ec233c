Namespace GaldeLio.Common6
    Partial Public Module HelperWpf
        ''' <summary>A WPF colour as a 32-bit ARGB value (as System.Drawing.Color.FromArgb takes it).</summary>
        Public Function ToArgb(color As System.Windows.Media.Color) As Integer
            Return (CInt(color.A) << 24) Or (CInt(color.R) << 16) Or (CInt(color.G) << 8) Or color.B
        End Function
    End Module
End Namespace

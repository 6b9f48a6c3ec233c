' Stand-in for NetSparkle's WPF helper that turns the program's icon into the image its windows show
' (NetSparkle is not served).
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace NetSparkleUpdater.UI.WPF
    Public Module IconExtensions
        <Extension>
        Public Function ToImageSource(icon As System.Drawing.Icon) As ImageSource
            Return Interop.Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)
        End Function
    End Module
End Namespace

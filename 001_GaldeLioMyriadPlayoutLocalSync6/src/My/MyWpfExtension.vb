Namespace My
    ''' <summary>
    ''' My.Application (this program's Application) and My.Computer for a WPF program.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName>
    Friend Module MyWpfExtension
        Private ReadOnly _Computer As New Global.Microsoft.VisualBasic.Devices.Computer

        Friend ReadOnly Property Application As Application
            Get
                Return CType(Windows.Application.Current, Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return _Computer
            End Get
        End Property
    End Module
End Namespace

Partial Class Application
    Inherits Windows.Application

    ''' <summary>Title, product name and version of this program's assembly.</summary>
    Friend ReadOnly Property Info As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly)
End Class

Namespace My
    ''' <summary>My.Application (the running Application) and My.Computer.</summary>
    <HideModuleName>
    Friend Module MyWpfExtension
        ''' <summary>
        ''' Created once and shared by every use of My.Computer.
        ''' </summary>
        Private ReadOnly _Computer As New Microsoft.VisualBasic.Devices.Computer

        Friend ReadOnly Property Application As Global.GaldeLio.MyriadUpgradeUtility6.Application
            Get
                ' The running WPF application cast to this utility's Application type; it is
                ' Nothing before that application exists.
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.MyriadUpgradeUtility6.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Microsoft.VisualBasic.Devices.Computer
            Get
                ' Always the same instance.
                Return _Computer
            End Get
        End Property
    End Module
End Namespace

Namespace My
    ''' <summary>My.Application and My.Computer for this WPF program.</summary>
    <HideModuleName>
    Friend Module MyWpfExtension
        ''' <summary>
        ''' Created once and shared by every use of My.Computer.
        ''' </summary>
        Private ReadOnly _Computer As New Devices.Computer

        Friend ReadOnly Property Application As MyriadPlayoutStatus6.Application
            Get
                ' The running WPF application cast to this program's Application type; it is
                ' Nothing before that application exists.
                Return CType(Global.System.Windows.Application.Current, MyriadPlayoutStatus6.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Devices.Computer
            Get
                ' Always the same instance.
                Return _Computer
            End Get
        End Property
    End Module
End Namespace

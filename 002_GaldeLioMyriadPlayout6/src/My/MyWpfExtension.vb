Namespace My
    ''' <summary>My.Application (the running Application) and My.Computer.</summary>
    <HideModuleName>
    Friend Module MyWpfExtension
        ''' <summary>
        ''' Created once, when the module is first used; every read of Computer returns this same
        ''' instance.
        ''' </summary>
        Private ReadOnly _Computer As New Global.Microsoft.VisualBasic.Devices.Computer

        Friend ReadOnly Property Application As Global.GaldeLio.MyriadPlayout6.Application
            Get
                ' Casts Application.Current to this program's Application type. Gives Nothing when
                ' no WPF application is running, and throws InvalidCastException if the running
                ' application is of another type.
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.MyriadPlayout6.Application)
            End Get
        End Property

        ''' <summary>The running playout program (the hub's name for My.Application).</summary>
        Friend ReadOnly Property MyriadPlayoutApplication As Global.GaldeLio.MyriadPlayout6.Application
            Get
                ' Forwards to Application, so both names give the same object.
                Return Application
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return _Computer
            End Get
        End Property
    End Module
End Namespace

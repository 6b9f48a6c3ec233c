Namespace My
    ''' <summary>My.Application: the running Application.</summary>
    <HideModuleName>
    Friend Module MyWpfExtension
        Friend ReadOnly Property Application As Global.GaldeLio.MyriadMediaEngineHost6.Application
            Get
                ' The running WPF application cast to this host's Application type; it is Nothing
                ' before that application exists.
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.MyriadMediaEngineHost6.Application)
            End Get
        End Property
    End Module
End Namespace

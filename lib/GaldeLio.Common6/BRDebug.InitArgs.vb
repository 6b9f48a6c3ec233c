Namespace GaldeLio.Common6
    Partial Public Module ___BRDebug
        ''' <summary>InitDebug for the program itself (named after its entry assembly).</summary>
        Public Sub InitDebug(args As List(Of String))
            InitDebug(Nothing, args)
        End Sub
    End Module
End Namespace

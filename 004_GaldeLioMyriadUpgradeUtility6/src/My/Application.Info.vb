Partial Class Application
    ''' <summary>
    ''' Built once from the assembly that holds Application, which is this program's own assembly.
    ''' </summary>
    Private ReadOnly _Info As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(Application).Assembly)

    ''' <summary>The program's assembly details (title, folder, name).</summary>
    Public ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return _Info
        End Get
    End Property
End Class

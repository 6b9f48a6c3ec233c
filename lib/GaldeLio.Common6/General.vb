Imports System.Reflection

Namespace GaldeLio.Common6
    ''' <summary>The program's title, version and single-instance check, by the name General.</summary>
    Public NotInheritable Class General
        ''' <summary>
        ''' Only shared members are used, so the class is never created.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function GetApplicationTitle() As String
            Return ___BRGeneral.GetApplicationTitle()
        End Function

        Public Shared Function IsApplicationAlreadyRunning(allSessions As Boolean) As Boolean
            Return ___BRGeneral.IsApplicationAlreadyRunning(allSessions)
        End Function

        ''' <summary>The program's informational version, e.g. "6.1.2", optionally without its "+build" part.</summary>
        Public Shared Function GetApplicationInformationalVersion(withoutBuildMetadata As Boolean) As String
            ' GetEntryAssembly can be Nothing when no managed entry point started the process. In
            ' that case the assembly of the calling method is used.
            Dim program = If(Assembly.GetEntryAssembly, Assembly.GetCallingAssembly)
            Dim version = If(program.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)?.InformationalVersion, program.GetName.Version.ToString)
            ' For "6.1.2+a1b2", plus is 5, so Substring(0, 5) gives "6.1.2". Without "+", plus is
            ' -1 and the whole text is returned.
            Dim plus = version.IndexOf("+"c)
            Return If(withoutBuildMetadata AndAlso plus >= 0, version.Substring(0, plus), version)
        End Function
    End Class
End Namespace

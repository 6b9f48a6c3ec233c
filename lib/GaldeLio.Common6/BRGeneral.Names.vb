Imports System.IO
Imports System.Reflection

Namespace GaldeLio.Common6
    Partial Public Module ___BRGeneral
        ''' <summary>The name with each character a file name can't hold replaced (e.g. "a/b" with "" gives "ab").</summary>
        Public Function SanitiseFilename(name As String, replacement As String) As String
            Dim invalid = Path.GetInvalidFileNameChars
            Return String.Concat(If(name, "").Select(Function(c) If(invalid.Contains(c), replacement, c.ToString)))
        End Function

        ''' <summary>The program's informational version, e.g. "6.1.2", optionally without its "+build" part.</summary>
        Public Function GetApplicationInformationalVersion(withoutBuildMetadata As Boolean) As String
            Dim program = If(Assembly.GetEntryAssembly, Assembly.GetCallingAssembly)
            Dim version = If(program.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)?.InformationalVersion, program.GetName.Version.ToString)
            Dim plus = version.IndexOf("+"c)
            Return If(withoutBuildMetadata AndAlso plus >= 0, version.Substring(0, plus), version)
        End Function
    End Module
End Namespace

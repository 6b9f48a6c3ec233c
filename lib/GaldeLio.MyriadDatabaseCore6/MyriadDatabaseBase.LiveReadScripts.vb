Imports System.IO

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabaseBase
        ''' <summary>A live read script: its file (Reference), shown by its title.</summary>
        Public Class LiveReadScriptInfo
            Public Property Reference As String

            ''' <summary>The script's name, as menus show it.</summary>
            Public ReadOnly Property Header As String
                Get
                    Return ToString()
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return Path.GetFileNameWithoutExtension(Reference)
            End Function
        End Class

        ''' <summary>The live read scripts in the scripts folder, by name; none when the folder is missing.</summary>
        Public Function ReadLiveReadScripts() As List(Of LiveReadScriptInfo)
            If String.IsNullOrEmpty(FileLocations.Data) OrElse Not Directory.Exists(FileLocations.Scripts) Then Return New List(Of LiveReadScriptInfo)
            Return Directory.GetFiles(FileLocations.Scripts).OrderBy(Function(f) f, StringComparer.CurrentCultureIgnoreCase).
                Select(Function(f) New LiveReadScriptInfo With {.Reference = f}).ToList
        End Function

        ''' <summary>The text of the script file reference names.</summary>
        Public Function ReadLiveReadScript(reference As String) As String
            Return File.ReadAllText(reference)
        End Function
    End Class
End Namespace

Imports Microsoft.Win32

Namespace GaldeLio.Common6
    Partial Public Module BRRegistry
        ''' <summary>Writes the value in the given registry view (a RegistryView value; -1 is the default view).</summary>
        Public Function WriteDWord(hive As HiveConstants, keyName As String, valueName As String, value As Integer, registryView As Long) As Boolean
            ' -1 hands the write to the default-view overload, which goes through WriteValue.
            If registryView = -1 Then Return WriteDWord(hive, keyName, valueName, value)
            Try
                ' CreateSubKey opens the key for writing and first makes it and any missing
                ' parents. Using closes both keys even when SetValue throws.
                Using root = RegistryKey.OpenBaseKey(CType(hive, RegistryHive), CType(registryView, RegistryView)), key = root.CreateSubKey(keyName)
                    key.SetValue(valueName, value, RegistryValueKind.DWord)
                End Using
                Return True
            Catch ex As Exception
                ' A failure is only logged, not reported, so callers see nothing but False.
                Append($"Registry write {hive}\{keyName}\{valueName} failed: {ex.Message}")
                Return False
            End Try
        End Function
    End Module
End Namespace

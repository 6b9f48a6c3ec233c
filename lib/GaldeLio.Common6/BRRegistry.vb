Imports Microsoft.Win32

Namespace GaldeLio.Common6
    ''' <summary>
    ''' Registry values read with a default and written without throwing. HiveConstants hold the
    ''' same numbers as RegistryHive.
    ''' </summary>
    Public Module BRRegistry
        ''' <summary>
        ''' Each value matches the RegistryHive number, so the CType in OpenKey maps it directly.
        ''' </summary>
        Public Enum HiveConstants
            HKEY_CLASSES_ROOT = &H80000000
            HKEY_CURRENT_USER = &H80000001
            HKEY_LOCAL_MACHINE = &H80000002
            HKEY_USERS = &H80000003
        End Enum

        Private Function OpenKey(hive As HiveConstants, keyName As String, writable As Boolean) As RegistryKey
            Dim root = RegistryKey.OpenBaseKey(CType(hive, RegistryHive), RegistryView.Default)
            ' A writable open creates a missing key, while a read-only open returns Nothing for
            ' one.
            Return If(writable, root.CreateSubKey(keyName), root.OpenSubKey(keyName))
        End Function

        Private Function ReadValue(hive As HiveConstants, keyName As String, valueName As String) As Object
            Try
                Using key = OpenKey(hive, keyName, False)
                    ' The ?. turns a missing key into Nothing, which makes the readers below fall
                    ' back to their default.
                    Return key?.GetValue(valueName)
                End Using
            Catch ex As Exception
                ' Any read failure, such as denied access, is treated as if the value were absent.
                Return Nothing
            End Try
        End Function

        Private Function WriteValue(hive As HiveConstants, keyName As String, valueName As String, value As Object, kind As RegistryValueKind) As Boolean
            Try
                Using key = OpenKey(hive, keyName, True)
                    key.SetValue(valueName, value, kind)
                End Using
                Return True
            Catch ex As Exception
                Append($"Registry write {hive}\{keyName}\{valueName} failed: {ex.Message}")
                Return False
            End Try
        End Function

        Public Function ReadDWord(hive As HiveConstants, keyName As String, valueName As String, defaultValue As Integer) As Integer
            Dim value = ReadValue(hive, keyName, valueName)
            ' Only a stored DWORD comes back as an Integer. A string "5" or a QWORD gives
            ' defaultValue.
            Return If(TypeOf value Is Integer, CInt(value), defaultValue)
        End Function

        Public Function WriteDWord(hive As HiveConstants, keyName As String, valueName As String, value As Integer) As Boolean
            Return WriteValue(hive, keyName, valueName, value, RegistryValueKind.DWord)
        End Function

        Public Function ReadString(hive As HiveConstants, keyName As String, valueName As String, defaultValue As String) As String
            Dim value = ReadValue(hive, keyName, valueName)
            ' String and expandable string values come back as String. A multi-string comes back
            ' as String(), so it gives defaultValue.
            Return If(TypeOf value Is String, CStr(value), defaultValue)
        End Function

        Public Function WriteString(hive As HiveConstants, keyName As String, valueName As String, value As String) As Boolean
            ' Nothing is written as an empty string, since SetValue throws on a null value.
            Return WriteValue(hive, keyName, valueName, If(value, ""), RegistryValueKind.String)
        End Function

        Public Function KeyExists(hive As HiveConstants, keyName As String) As Boolean
            Try
                Using key = OpenKey(hive, keyName, False)
                    ' This is True only when the key opens for reading. A key that exists but
                    ' can't be opened throws, and the catch turns that into False.
                    Return key IsNot Nothing
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Module
End Namespace

' Reads and writes values in one INI file through the Windows private-profile API, with the file
' path fixed at construction. Each write passes its arguments to a kernel32 call, hands the return
' value and last error to ___BRDebug, then forces a flush so other programs see the change at
' once. It reports success when the API returns nonzero. Reads return strings, integers, booleans
' or whole sections, and booleans are stored as integers, so WriteBoolean and ReadBoolean belong
' together.
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' This class gives a basic INI class.
''' </summary>
Public Class cINIFile


    ''' <summary>
    ''' CharSet.Auto selects the Unicode entry points on current Windows, and ReadSectionAsString
    ''' relies on that when it reads two bytes per character.
    ''' </summary>
    Private Class NativeMethods
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function GetPrivateProfileString(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDefault As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpReturnedString As Global.System.Text.StringBuilder, ByVal nSize As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
        End Function
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function WritePrivateProfileString(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
        End Function
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function GetPrivateProfileInt(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, ByVal nDefault As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
        End Function
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function GetPrivateProfileSection(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String, ByVal lpReturnedString As IntPtr, ByVal nSize As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFilename As String) As Integer
        End Function
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function WritePrivateProfileSection(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
        End Function

        <DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Public Shared Function GetLastError() As Integer
        End Function
    End Class

    Private _Filename As String

    Public Function WriteSection(ByRef SectionName As String, ByRef Data As String) As Boolean
        Dim result As Integer = 0

        '払DEBUG払
        Dim SMsg As String

        ' Null characters in the section text appear as "....." only in the debug text;
        ' SectionName itself is passed to the API unchanged.
        SMsg = SectionName.Replace(vbNullChar, ".....")

        ___BRDebug.EnterMethod(SMsg)
        ' WritePrivateProfileSection replaces the whole section with Data, which must hold
        ' "key=value" entries each ended by a null character plus one extra null at the end, e.g.
        ' "a=1" & vbNullChar & "b=2" & vbNullChar & vbNullChar.
        result = NativeMethods.WritePrivateProfileSection(SectionName, Data, _Filename)
        '払DEBUG払
        SMsg = "Return value : " & result.ToString & ",error code : " & NativeMethods.GetLastError.ToString
        ___BRDebug.Append(SMsg, DebugMode.Detailed, DebugIndent.None)

        Flush()

        '払DEBUG払
        ___BRDebug.ExitMethod()

        WriteSection = result <> 0
    End Function

    Public Function WriteString(ByRef Section As String, ByRef Key As String, ByRef Value As String) As Boolean
        Dim result As Integer = 0

        '払DEBUG払
        Dim SMsg As String

        SMsg = Section & "," & Key & "," & Value

        ___BRDebug.EnterMethod(SMsg)
        result = NativeMethods.WritePrivateProfileString(Section, Key, Value, _Filename)
        '払DEBUG払
        SMsg = "Return value : " & result.ToString & ",error code : " & NativeMethods.GetLastError.ToString
        ___BRDebug.Append(SMsg, DebugMode.Detailed, DebugIndent.None)

        Flush()

        '払DEBUG払
        ___BRDebug.ExitMethod()

        WriteString = result <> 0
    End Function

    Public Function ReadString(ByRef Section As String, ByRef Key As String, ByRef [Default] As String) As String
        Dim result As String = ""

        '払DEBUG払
        Dim SMsg As String

        SMsg = Section & "," & Key & "," & [Default]
        ___BRDebug.EnterMethod(SMsg)

        Dim count As Integer = 0, sb As New StringBuilder(256)
        ' The buffer holds 256 characters including the terminator. The API returns the count
        ' copied without the terminator and copies Default when the key is missing.
        count = NativeMethods.GetPrivateProfileString(Section, Key, [Default], sb, sb.Capacity, _Filename)
        SMsg = "Read " & count.ToString & " chars, error code : " & NativeMethods.GetLastError.ToString
        ___BRDebug.Append(SMsg, DebugMode.Detailed, DebugIndent.None)

        ' count is 0 only when both the stored value and Default are empty, which leaves result as
        ' "".
        If count > 0 Then result = Left(sb.ToString(), count)

        ___BRDebug.ExitMethod(result)

        ReadString = result
    End Function

    Public Function WriteInteger(ByRef Section As String, ByRef Key As String, ByRef Value As Integer) As Boolean
        Dim result As Integer = 0

        '払DEBUG払
        Dim SMsg As String

        SMsg = Section & "," & Key & "," & Value

        ___BRDebug.EnterMethod(SMsg)
        result = NativeMethods.WritePrivateProfileString(Section, Key, Value.ToString, _Filename)
        '払DEBUG払
        SMsg = "Return value : " & result.ToString & ",error code : " & NativeMethods.GetLastError.ToString
        ___BRDebug.Append(SMsg, DebugMode.Detailed, DebugIndent.None)

        Flush()

        '払DEBUG払
        ___BRDebug.ExitMethod()

        WriteInteger = result <> 0
    End Function

    Public Function ReadInteger(ByRef Section As String, ByRef Key As String, ByRef [Default] As Integer) As Integer
        Dim result As Integer = 0

        result = NativeMethods.GetPrivateProfileInt(Section, Key, [Default], _Filename)

        ReadInteger = result
    End Function

    Public Function WriteBoolean(ByRef Section As String, ByRef Key As String, ByRef Value As Boolean) As Boolean
        Dim result As Integer = 0

        '払DEBUG払
        Dim SMsg As String

        SMsg = Section & "," & Key & "," & Value
        ___BRDebug.EnterMethod(SMsg)
        ' CInt(True) is -1 in Visual Basic, so True is stored as "-1" and False as "0".
        result = NativeMethods.WritePrivateProfileString(Section, Key, CInt(Value), _Filename)
        '払DEBUG払
        SMsg = "Return value : " & result.ToString & ",error code : " & NativeMethods.GetLastError.ToString
        ___BRDebug.Append(SMsg, DebugMode.Detailed, DebugIndent.None)

        Flush()

        '払DEBUG払
        ___BRDebug.ExitMethod()

        WriteBoolean = result <> 0
    End Function

    Public Function ReadBoolean(ByRef Section As String, ByRef Key As String, ByRef [Default] As Boolean) As Boolean
        Dim result As Boolean = False

        '払DEBUG払
        Dim SMsg As String

        SMsg = Section & "," & Key & "," & [Default]
        ___BRDebug.EnterMethod(SMsg)

        ' Any nonzero stored integer reads as True, so "-1" from WriteBoolean and a hand-written
        ' "1" both give True. Default goes in as -1 or 0 and comes back when the key is absent.
        result = (0 <> NativeMethods.GetPrivateProfileInt(Section, Key, CInt([Default]), _Filename))

        ___BRDebug.ExitMethod()

        ReadBoolean = result
    End Function

    Public Function ReadSectionAsStringArray(ByRef Section As String) As String()
        ' Doubled nulls are removed before splitting on single nulls. For example,
        ' "a=1",null,"b=2",null gives {"a=1","b=2",""}, which ends with an empty element.
        Return Split(ReadSectionAsString(Section).Replace(vbNullChar & vbNullChar, ""), vbNullChar)
    End Function

    Public Function ReadSectionAsString(ByRef Section As String) As String
        Dim Result As String = ""

        ' The API is told this unmanaged buffer holds 10000 characters, so longer sections are cut
        ' to that size. The buffer is freed once the text has been copied out.
        Dim p As IntPtr = Marshal.AllocHGlobal(10000 * Marshal.SystemDefaultCharSize)

        Dim LoopIdx As Integer
        ' The API returns the number of characters copied, not counting the final null. Doubling
        ' that gives the byte length, and each step reads one two-byte UTF-16 unit. For
        ' "a=1",null,"b=2",null,null it returns 8, so LoopIdx runs 0,2,…,14 and eight characters
        ' are copied, including both separating nulls.
        For LoopIdx = 0 To (NativeMethods.GetPrivateProfileSection(Section, p, 10000, _Filename) * 2) - 1 Step 2
            Result &= ChrW(Marshal.ReadInt16(p, LoopIdx))

        Next LoopIdx

        Dim LinBuf As Byte()
        ReDim LinBuf(20000 * Marshal.SizeOf(Of Char))
        LinBuf = System.Text.Encoding.Unicode.GetBytes(Result)
        Result = System.Text.Encoding.Unicode.GetString(LinBuf)
        Marshal.FreeHGlobal(p)

        Return Result

    End Function


    Private Sub Flush()
        'Windows flushes read and write INI changes once per minute. Sometimes this lag has been too great
        'For example, when an INI entry is written by a program, then immediately afterwards an application that uses it is launched
        NativeMethods.WritePrivateProfileString(Nothing, Nothing, Nothing, _Filename)
    End Sub

    Public Sub New(ByVal Filename As String)
        ' The name is stored as given, and the API looks up a name without a path in the Windows
        ' directory.
        _Filename = Filename
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return _Filename
        End Get
    End Property

End Class

Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports System.Security.Principal

Namespace GaldeLio.Common6
    ''' <summary>
    ''' General helpers: text sections, ranges, files and the running program.
    ''' </summary>
    <HideModuleName>
    Public Module ___BRGeneral
        Private _SingleInstanceMutex As Mutex

        ''' <summary>
        ''' Returns the value that follows key and separator in text, up to the terminator or the
        ''' end, e.g. ("a /Port=9 b", "/Port", "=") gives "9"; "" when the key is not there. A quoted
        ''' value runs to its closing quote and comes without the quotes: /Profile="Studio A" gives Studio A.
        ''' </summary>
        Public Function GetStringSection2(text As String, key As String, separator As String, Optional caseSensitive As Boolean = False, Optional terminator As String = " ", Optional trimResult As Boolean = True) As String
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(key) Then Return ""
            Dim comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim keyAt = text.IndexOf(key & separator, comparison)
            If keyAt < 0 Then Return ""
            Dim start = keyAt + key.Length + separator.Length
            Dim finish = If(String.IsNullOrEmpty(terminator), -1, text.IndexOf(terminator, start, comparison))
            If start < text.Length AndAlso text(start) = """"c AndAlso text.IndexOf(""""c, start + 1) > 0 Then
                start += 1
                finish = text.IndexOf(""""c, start)
            End If
            Dim result = If(finish < 0, text.Substring(start), text.Substring(start, finish - start))
            Return If(trimResult, result.Trim, result)
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function CheckFileExists(fileName As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(fileName) AndAlso File.Exists(fileName)
        End Function

        ''' <summary>The program's title, else its assembly name.</summary>
        Public Function GetApplicationTitle() As String
            Dim program = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
            Dim title = program.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title
            Return If(String.IsNullOrWhiteSpace(title), program.GetName().Name, title)
        End Function

        ''' <summary>
        ''' True when another copy of this program already holds its instance mutex, in this session,
        ''' or on the whole machine when allSessions is set. The first copy keeps the mutex.
        ''' </summary>
        Public Function IsApplicationAlreadyRunning(allSessions As Boolean) As Boolean
            Dim name = If(allSessions, "Global\", "Local\") & GetApplicationTitle()
            Dim createdNew As Boolean
            Dim instanceMutex As New Mutex(True, name, createdNew)
            If Not createdNew Then
                instanceMutex.Dispose()
                Return True
            End If
            _SingleInstanceMutex = instanceMutex
            Return False
        End Function

        ''' <summary>The local name of the group that holds every user.</summary>
        Public Function GetEveryoneSecurityGroupName() As String
            Return New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing).Translate(GetType(NTAccount)).Value
        End Function

        <Extension>
        Public Function HasItems(items As IEnumerable) As Boolean
            Return items IsNot Nothing AndAlso items.GetEnumerator.MoveNext
        End Function
    End Module
End Namespace

Imports Microsoft.Win32

Namespace GaldeLio.Common6
    Partial Public Module DatabaseMethods
        Private Const SQL_SERVER_KEY As String = "SOFTWARE\Microsoft\Microsoft SQL Server"

        ''' <summary>
        ''' The SQL Server instances installed on this computer at minVersion or later, as
        ''' COMPUTER\INSTANCE (the default instance ends in MSSQLSERVER); Nothing when none is installed.
        ''' </summary>
        Public Function GetLocalSQLDBInstances(minVersion As Version) As List(Of String)
            Using names = Registry.LocalMachine.OpenSubKey(SQL_SERVER_KEY & "\Instance Names\SQL")
                If names Is Nothing Then Return Nothing
                Dim result As New List(Of String)
                For Each instance In names.GetValueNames()
                    Dim id = TryCast(names.GetValue(instance), String)
                    Using setup = Registry.LocalMachine.OpenSubKey($"{SQL_SERVER_KEY}\{id}\Setup")
                        Dim installed As Version = Nothing
                        If setup IsNot Nothing AndAlso Version.TryParse(TryCast(setup.GetValue("Version"), String), installed) AndAlso installed < minVersion Then Continue For
                    End Using
                    result.Add($"{Environment.MachineName}\{instance}")
                Next
                Return result
            End Using
        End Function

        ''' <summary>The LocalDB versions installed; Nothing when LocalDB is not installed.</summary>
        Public Function GetLocalDBVersions() As List(Of String)
            Using versions = Registry.LocalMachine.OpenSubKey(SQL_SERVER_KEY & " Local DB\Installed Versions")
                Return versions?.GetSubKeyNames().ToList()
            End Using
        End Function

        ''' <summary>The current user's LocalDB instance names; Nothing when there are none.</summary>
        Public Function GetLocalDBInstances() As List(Of String)
            Using instances = Registry.CurrentUser.OpenSubKey(SQL_SERVER_KEY & "\UserInstances")
                If instances Is Nothing Then Return Nothing
                Return instances.GetSubKeyNames().
                    Select(Function(k)
                               Using instance = instances.OpenSubKey(k)
                                   Return TryCast(instance?.GetValue("InstanceName"), String)
                               End Using
                           End Function).Where(Function(n) n > "").ToList()
            End Using
        End Function

        ''' <summary>True when the list holds the value, compared as given.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function Contains(list As IEnumerable(Of String), value As String, comparisonType As StringComparison) As Boolean
            Return list.Any(Function(s) String.Equals(s, value, comparisonType))
        End Function
    End Module
End Namespace

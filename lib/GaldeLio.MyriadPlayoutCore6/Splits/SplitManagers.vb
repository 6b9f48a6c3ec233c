Imports System.Collections.Concurrent
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork

Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>The program's split managers, one for each station and split reference.</summary>
    Public NotInheritable Class SplitManagers
        Private Shared ReadOnly _Managers As New ConcurrentDictionary(Of String, ISplitManager)

        Private Sub New()
        End Sub

        ''' <summary>The station's split manager for the reference, made the first time it is asked for.</summary>
        Public Shared Function GetOrCreateManager(database As MyriadDatabase, externalReference As String, stationId As Integer) As ISplitManager
            Return _Managers.GetOrAdd($"{stationId}|{externalReference}", Function(k) New SplitManager(database, externalReference, stationId))
        End Function

        Public Shared Function GetAllSplitManagers() As List(Of ISplitManager)
            Return _Managers.Values.ToList
        End Function
    End Class
End Namespace

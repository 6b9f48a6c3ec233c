Imports System.Net.Http

Namespace GaldeLio.Common6
    ''' <summary>What the programs' web requests share: one HttpClient for the whole process.</summary>
    Public NotInheritable Class WebUtilitiesShared
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property SharedHttpClient As New HttpClient
    End Class
End Namespace

Imports System.Net.Http
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6.Stations
    ''' <summary>The vendor portal's station API: a station's published details, found by its API key.</summary>
    Public NotInheritable Class GarnoBex
        Private Sub New()
        End Sub

        Public Const StationApiUrl As String = "https://my.vendor-portal.example/api/station/"

        ''' <summary>A station's details as the portal publishes them.</summary>
        Public Class BRStationInformation
            Public Property StationName As String
            Public Property Callsign As String
            Public Property Tagline As String
            Public Property LogoURL As String
        End Class

        ''' <summary>The station's details; a failed request gives its message instead.</summary>
        Public Shared Async Function ReadStationInformationAsync(apiKey As String) As Task(Of ObjectResult(Of BRStationInformation))
            Try
                Using request As New HttpRequestMessage(HttpMethod.Get, StationApiUrl & Uri.EscapeDataString(If(apiKey, "")))
                    Using response = Await WebUtilitiesShared.SharedHttpClient.SendAsync(request)
                        response.EnsureSuccessStatusCode()
                        Return New ObjectResult(Of BRStationInformation)(JsonConvert.DeserializeObject(Of BRStationInformation)(Await response.Content.ReadAsStringAsync()))
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is TaskCanceledException
                Return New ObjectResult(Of BRStationInformation)(ex)
            End Try
        End Function
    End Class
End Namespace

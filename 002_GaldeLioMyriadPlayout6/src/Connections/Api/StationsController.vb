' Read-only API endpoints that report the stations currently open in the running application. Each
' call reads My.Application.ActiveStations at that moment: IDs come from its keys, and names and
' details from each value's StationInfo.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Logging
Imports GaldeLio.Common6.Migration
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports Microsoft.AspNet.SignalR.Client
Imports System.Net.Http
Imports System.Web.Http

Namespace Connections.Api

    Public Class StationsController
        Inherits ApiController


#Region "Getters"


        <Authorize, HttpGet, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Function GetOpenStationsNames() As ObjectResult(Of List(Of String))
            ' A station whose StationInfo is Nothing still adds an entry, as Nothing, so the list
            ' has one item per active station.
            Return New ObjectResult(Of List(Of String))((My.Application?.ActiveStations.Values).Select(Function(i) i.StationInfo?.StationName).ToList())
        End Function

        <Authorize, HttpGet, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Function GetOpenStationsIDs() As ObjectResult(Of List(Of Integer))
            ' The null-conditional chain covers Keys.ToList, so a missing My.Application gives a
            ' result wrapping Nothing rather than an empty list.
            Return New ObjectResult(Of List(Of Integer))(My.Application?.ActiveStations.Keys.ToList)
        End Function

        <Authorize, HttpGet, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Function GetOpenStationsInformations() As ObjectResult(Of List(Of StationInfo))
            Return New ObjectResult(Of List(Of StationInfo))((My.Application?.ActiveStations.Values).Select(Function(i) i.StationInfo).ToList())
        End Function

#End Region


    End Class


End Namespace

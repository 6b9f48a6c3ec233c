Imports System.Net.Http
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Connections

Namespace Connections.Api

    Public Class SystemController
        Inherits ApiController

#Region "System"
        ''' <summary>
        ''' Access point for the Local Time
        ''' </summary>
        ''' <returns>The local server time</returns>
        <Authorize, HttpGet, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Function GetLocalTime() As ObjectResult(Of DateTime)
            Return New ObjectResult(Of DateTime)(DateTime.Now)
        End Function

        ''' <summary>
        ''' Return UTC Time of the Server
        ''' </summary>
        <Authorize, HttpGet, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Function GetUtcTime() As ObjectResult(Of DateTime)
            ' Kind is Utc, so the value does not depend on the server's time zone.
            Return New ObjectResult(Of DateTime)(DateTime.UtcNow)
        End Function

        ''' <summary>
        ''' Returns the Computer Name of the Server
        ''' </summary>
        <Authorize, HttpGet, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Function GetComputerName() As StringResult
            Return New StringResult(Environment.MachineName)
        End Function

#End Region

    End Class

End Namespace

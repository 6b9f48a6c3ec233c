' Serves the current user over the API and counts each call. Only an instance built with
' isSharedInstance True creates an ObjectWatcher. Instances made with the parameterless
' constructor leave SharedMetrics as Nothing, so the endpoint records its counts through the
' static SharedInstance instead.
Imports System.Net.Http
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Logging
Imports GaldeLio.Licensing

Namespace Connections.Api

    Public Class UsersController
        Inherits ApiController

        Friend SharedMetrics As ObjectWatcher

        ''' <summary>
        ''' Built once, when the class is first used, so every GetCurrentUser call adds to the same
        ''' RESTCount counter.
        ''' </summary>
        Private Shared ReadOnly SharedInstance As New UsersController(True)

        Public Sub New()

        End Sub

        Public Sub New(isSharedInstance As Boolean)

            If isSharedInstance Then
                SharedMetrics = New ObjectWatcher(Me, True, True)
            End If

        End Sub

#Region "Users"

        <Authorize, HttpGet, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Function GetCurrentUser() As ObjectResult(Of MyriadUser)
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetCurrentUser")
            Return New ObjectResult(Of MyriadUser)(My.Application?.CurrentUser)
        End Function

#End Region

    End Class

End Namespace

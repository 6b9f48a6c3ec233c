Imports System.Net
Imports System.Net.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters

Namespace GaldeLio.MyriadDatabaseCore6.Connections
    ''' <summary>
    ''' Lets a REST call through only with an API key from the configured lists, given in the
    ''' "ApiKey" header or the "apiKey" query value. Reading needs a read key, writing a write key;
    ''' an empty list asks for no key. With AllowAccessViaUserToken a call whose user the host has
    ''' authenticated from a user token passes without a key; the "ApiKey" identity that the host
    ''' gives every caller is no user token.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, AllowMultiple:=False)>
    Public Class AuthorizeByApiKeyAttribute
        Inherits AuthorizationFilterAttribute

        Public Shared ReadOnly Property ReadAuthorizationApiKeys As New List(Of String)
        Public Shared ReadOnly Property WriteAuthorizationApiKeys As New List(Of String)

        Public Property NeedsWritePermission As Boolean
        Public Property AllowAccessViaUserToken As Boolean

        Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
            Dim keys = If(NeedsWritePermission, WriteAuthorizationApiKeys, ReadAuthorizationApiKeys)
            If keys.Count = 0 Then Return
            Dim identity = actionContext.RequestContext?.Principal?.Identity
            If AllowAccessViaUserToken AndAlso identity IsNot Nothing AndAlso identity.IsAuthenticated AndAlso identity.AuthenticationType <> "ApiKey" Then Return

            Dim request = actionContext.Request
            Dim values As IEnumerable(Of String) = Nothing
            Dim key = If(request.Headers.TryGetValues("ApiKey", values), values.FirstOrDefault(),
                         request.GetQueryNameValuePairs().FirstOrDefault(Function(p) p.Key.Equals("apiKey", StringComparison.OrdinalIgnoreCase)).Value)
            If key Is Nothing OrElse Not keys.Contains(key) Then
                actionContext.Response = request.CreateResponse(HttpStatusCode.Unauthorized)
            End If
        End Sub
    End Class
End Namespace

' Returns the open database's description to an authorised read-only caller, or a message when no
' database is open.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Connections

Namespace Connections.Api
    Public Class DatabasesController
        Inherits ApiController

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetDescription() As ObjectResult(Of DatabaseDescription)
            If My.Application?.MyriadDatabase?.DatabaseDescription Is Nothing Then
                Return New ObjectResult(Of DatabaseDescription)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If

            Dim db As DatabaseDescription = My.Application?.MyriadDatabase.DatabaseDescription.GetCopy()
            ' DBConnect is blanked on the copy returned by GetCopy, so its connection text never
            ' appears in the response.
            db.DBConnect = ""

            Return New ObjectResult(Of DatabaseDescription)(db)
        End Function
    End Class
End Namespace

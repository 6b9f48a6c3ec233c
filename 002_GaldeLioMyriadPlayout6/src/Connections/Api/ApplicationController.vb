' Exposes the running playout application's state over HTTP GET: a status snapshot, version
' numbers and the active profile name. GetStatus gathers the media engine type, support expiry
' status and, for the remote engine, its connection state. It then adds one entry for each active
' station that has a Qae. GetStatus and GetProfileName require authorisation and a read-only API
' key, while GetVersion carries neither attribute. GetStatus turns any exception into an error
' status, and GetVersion reports the failure and returns Nothing.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.Api

Namespace Connections.Api
    Public Class ApplicationController
        Inherits ApiController

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetStatus() As PlayoutApplicationStatus
            Try
                Dim status As New PlayoutApplicationStatus() With {
                    .MediaEngineType = My.Application.MediaEngine.PlayersType
                }

                ' The null-conditional chain assigns Nothing when the application or its licence
                ' manager is absent, instead of throwing.
                status.SupportExpiryStatus = My.Application?.LicenseManager?.SupportExpiryStatus

                status.InitialiseProperties()

                ' Connection state is read only for the remote player type and only when a client
                ' exists, so for local engines the property keeps its default.
                If My.Application.MediaEngine.PlayersType = MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.Remote AndAlso My.Application.MediaEngine.RemoteMediaEngineClient IsNot Nothing Then
                    status.RemoteMediaEngineConnectionState = My.Application.MediaEngine.RemoteMediaEngineClient.ConnectionState
                End If

                For Each stn In My.Application?.ActiveStations.Values
                    ' Stations without a Qae are skipped, so Stations can hold fewer entries than
                    ' ActiveStations.
                    If stn.Qae IsNot Nothing Then
                        Dim sStn As New PlayoutApplicationStatus.StationStatus()

                        If stn.StationInfo IsNot Nothing Then
                            sStn.StationName = stn.StationInfo.StationName
                            sStn.StationId = stn.StationInfo.StationId
                        End If

                        If stn.OnAir IsNot Nothing Then
                            sStn.OnAirStatus = stn.OnAir.Status
                        End If

                        With stn.Qae
                            sStn.QaeCurrentMode = .QaeState.Mode
                            ' When GetItem(0) returns Nothing, the null-conditional leaves both
                            ' the item text and the start time as Nothing.
                            sStn.QaeCurrentItemInformation = .ActiveItems.GetItem(0)?.ToString()
                            sStn.QaeCurrentItemStartTimeUtc = .ActiveItems.GetItem(0)?.StartDateTimeUtc
                            sStn.QaeHasDatabaseConnectionIssue = .HasDatabaseConnectionIssue

                        End With

                        status.Stations.Add(sStn)
                    End If
                Next

                Return status
            Catch ex As Exception
                ' Any failure still yields a PlayoutApplicationStatus, built from localised error
                ' text plus the exception.
                Return New PlayoutApplicationStatus(Localisation.My.Resources.GeneralResources.CouldNotReadApplicationStatusText, ex)
            End Try
        End Function

        <HttpGet>
        Public Function GetVersion() As ObjectResult(Of ApplicationVersion)
            Try
                ' Product and file versions come from the executable's version resource at the
                ' resource assembly's location, while AssemblyVersion comes from
                ' My.Application.Info.
                Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)
                Dim versionObject As New ApplicationVersion() With {
                    .AssemblyVersion = My.Application.Info.Version,
                    .InformationVersion = versionInfo.ProductVersion,
                    .FileVersion = versionInfo.FileVersion
                }

                Return New ObjectResult(Of ApplicationVersion)(versionObject)
            Catch ex As Exception
                ' The error goes to ___BRDebug.ReportError and the action returns Nothing rather
                ' than an error result.
                ___BRDebug.ReportError("failed to return version", ex, True)
                Return Nothing
            End Try
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetProfileName() As StringResult
            ' Returns a Nothing profile name when the application or its shared settings are
            ' unavailable.
            Return New StringResult(My.Application?.SharedSettings?.ProfileName)
        End Function
    End Class
End Namespace

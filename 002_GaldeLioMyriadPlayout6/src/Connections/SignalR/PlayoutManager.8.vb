' Exposes the playout application's on-air control and favourites data to remote SignalR callers
' as part of PlayoutManager. Every method first checks IsAuthenticated and, if that fails, returns
' a failed result carrying the not-authenticated text instead of throwing. The on-air methods
' resolve the selected station through GetSelectedStation and act on its OnAir object. They turn a
' missing station, a missing on-air system or any exception into a failed result with a message.
' The favourites methods read from the application-wide Favourites model, and all methods finish
' without waiting on real asynchronous work.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6.Connections.WebServices.SignalR
Imports GaldeLio.MyriadCore6.Connections.WebServices.SignalR.Arguments
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.CartWall
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.Shared
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR.Models
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Resources = GaldeLio.MyriadPlayout6.My.Resources
Imports ZoomControl = Telerik.Windows.Controls.ZoomControl


Namespace Connections.SignalR
    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager


        Public Async Function OnAirControlRequest() As Task(Of BooleanResult) Implements IPlayoutManager.OnAirControlRequest
            MetricsWatcher.TrackEvent("OnAirControlRequest")

            ' Make sure we aren't banned from authenticating
            If Not IsAuthenticated() Then
                ' Gives the Async function an Await; the task is already complete, so execution
                ' continues at once to the failure result.
                Await Task.CompletedTask

                Return New BooleanResult(False, Resources.GeneralResources.NotAuthenticatedText)
            End If

            Try
                Dim activeStation = GetSelectedStation()

                ' The null-conditional covers both cases: no station selected, or a station with
                ' no on-air system. Either one yields the same failure text.
                If activeStation?.OnAir Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.StationNotFoundNoOnairSystemText)

                ' The result's success value is whatever RequestOnAirControl returns, with the
                ' request tagged as External.
                Return New BooleanResult(activeStation.OnAir.RequestOnAirControl(RequestReasonEnum.External, True))
            Catch ex As Exception
                ' Exceptions become a failed result with the exception message, so the remote
                ' caller gets an answer rather than a fault.
                Return New BooleanResult(False, ex.Message)
            End Try
        End Function


        Public Async Function OnAirControlRelease() As Task(Of BooleanResult) Implements IPlayoutManager.OnAirControlRelease
            MetricsWatcher.TrackEvent("OnAirControlRelease")

            ' Make sure we aren't banned from authenticating
            If Not IsAuthenticated() Then
                Await Task.CompletedTask

                Return New BooleanResult(False, Resources.GeneralResources.NotAuthenticatedText)
            End If

            Try
                Dim activeStation = GetSelectedStation()

                If activeStation?.OnAir Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.StationNotFoundNoOnairSystemText)
                ' Any return value from ReleaseOnAirControl is not used; the release is reported
                ' as successful whenever it completes without throwing.
                activeStation.OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.External, True)
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex.Message)
            End Try
        End Function


        Public Async Function OnAirControlGetStatus() As Task(Of ObjectResult(Of OnAirControl.StatusEnum)) Implements IPlayoutManager.OnAirControlGetStatus
            ' Make sure we aren't banned from authenticating
            If Not IsAuthenticated() Then
                Await Task.CompletedTask

                Return New ObjectResult(Of OnAirControl.StatusEnum)(Nothing, Resources.GeneralResources.NotAuthenticatedText)
            End If

            Try
                Dim activeStation = GetSelectedStation()

                If activeStation?.OnAir Is Nothing Then Return New ObjectResult(Of OnAirControl.StatusEnum)(Nothing, PlayoutStringResources.StationNotFoundNoOnairSystemText)

                ' Status is read at call time, so the caller receives a snapshot that may change
                ' immediately afterwards.
                Return New ObjectResult(of OnAirControl.StatusEnum)(activeStation.OnAir.Status)
            Catch ex As Exception
                Return New ObjectResult(Of OnAirControl.StatusEnum)(Nothing, ex.Message)
            End Try
        End Function


        Public Async Function FavouritesGetCurrentSet() As Task(Of ObjectResult(Of FavouritesSet)) Implements IPlayoutManager.FavouritesGetCurrentSet
            ' EnterMethod is paired with an ExitMethod on each return path below, some with a note
            ' explaining which path was taken.
            Debug.EnterMethod()

            ' Make sure we aren't banned from authenticating
            If Not IsAuthenticated() Then
                Await Task.CompletedTask

                Debug.ExitMethod(Resources.GeneralResources.NotAuthenticatedText)
                Return New ObjectResult(Of FavouritesSet)(Nothing, Resources.GeneralResources.NotAuthenticatedText)
            End If

            Debug.ExitMethod()
            ' Both the application and its Favourites model are accessed null-conditionally. If
            ' either is absent, the result holds Nothing with no error message, unlike
            ' FavouritesGetSetsList, which reports a missing model explicitly.
            Return New ObjectResult(Of FavouritesSet)(My.Application?.Favourites?.CurrentSet)
        End Function


        Public Async Function FavouritesGetSetsList(setsType As FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList)) Implements IPlayoutManager.FavouritesGetSetsList
            Debug.EnterMethod()

            ' Make sure we aren't banned from authenticating
            If Not IsAuthenticated() Then
                Await Task.CompletedTask

                Debug.ExitMethod(Resources.GeneralResources.NotAuthenticatedText)
                Return New ObjectResult(Of FavouritesSetList)(Nothing, Resources.GeneralResources.NotAuthenticatedText)
            End If

            ' A missing model is reported with the no-favourites text before any set list is
            ' chosen.
            If My.Application.Favourites Is Nothing Then
                Debug.ExitMethod("no Favourites model")
                Return New ObjectResult(Of FavouritesSetList)(Nothing, FavouritesResources.NoFavouritesFoundText)
            End If

            Dim favouritesModel = My.Application.Favourites
            ' Picks the Personal, Shared or Network list from the same model; each branch returns
            ' that list as the result's value.
            Select Case setsType
                Case FavouritesTypeEnum.Personal
                    Debug.ExitMethod("Returning Personal Sets")
                    Return New ObjectResult(Of FavouritesSetList)(favouritesModel.PersonalSets)

                Case FavouritesTypeEnum.Shared
                    Debug.ExitMethod("Returning Shared Sets")
                    Return New ObjectResult(Of FavouritesSetList)(favouritesModel.SharedSets)

                Case FavouritesTypeEnum.Network
                    Debug.ExitMethod("Returning Network Sets")
                    Return New ObjectResult(Of FavouritesSetList)(favouritesModel.NetworkSets)
                Case Else
                    Debug.ExitMethod("Unknown Set Type")
                    ' For an unrecognised set type, the task's result is Nothing itself rather
                    ' than an ObjectResult carrying a message.
                    Return Nothing
            End Select
        End Function

    End Class
End Namespace

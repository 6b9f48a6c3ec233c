Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>Asks for one of the database's stations.</summary>
    Public Class SelectStationWindow
        Inherits Window

        ''' <summary>The station to start with, stations not to offer, and whether on-air information is shown.</summary>
        Public Class SelectStationParams
            ''' <summary>
            ''' -1 means no station is chosen at the start.
            ''' </summary>
            Public Property SelectedStationId As Integer = -1
            Public Property ShowOnAirInformation As Boolean
            ''' <summary>
            ''' Read-only, so callers add the ids to hide to this list rather than replacing it.
            ''' </summary>
            Public ReadOnly Property HideStationIds As New List(Of Integer)
        End Class

        Private ReadOnly _List As New ListBox With {.Height = 240}

        ''' <summary>
        ''' Private: the window is only built through Show, which reads and filters the stations.
        ''' </summary>
        Private Sub New(stations As List(Of StationInfo), params As SelectStationParams)
            Title = "Select Station"
            Width = 360
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            _List.ItemsSource = stations
            _List.DisplayMemberPath = NameOf(StationInfo.StationName)
            ' When no station has the requested id, nothing is selected, and OK and double click
            ' do nothing until the user picks one.
            _List.SelectedItem = stations.FirstOrDefault(Function(s) s.StationId = params.SelectedStationId)
            AddHandler _List.MouseDoubleClick, Sub() If _List.SelectedItem IsNot Nothing Then DialogResult = True
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 6, 0)}
            ' As with double click, OK needs a selection. Cancel, through IsCancel, ends
            ' ShowDialog with False.
            AddHandler ok.Click, Sub() If _List.SelectedItem IsNot Nothing Then DialogResult = True
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            buttons.Children.Add(ok)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75})
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(_List)
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        ''' <summary>
        ''' The chosen station's id (also put in params), or -1 when cancelled. The stations are the
        ''' database's of the given type, those of no recorded type (Playout) included.
        ''' </summary>
        Public Overloads Shared Function Show(owner As Window, database As MyriadDatabase, stationType As StationInfo.StationTypeEnum, params As SelectStationParams) As Integer
            ' When params is Nothing, a fresh one is used, so the caller sees the choice only
            ' through the return value.
            params = If(params, New SelectStationParams)
            ' The read runs on the thread pool and .Result blocks until it finishes, so the
            ' awaited continuation does not wait on the caller's UI thread. A Nothing result
            ' becomes an empty list. Hidden ids are dropped, and only stations of stationType or
            ' of type Playout are kept.
            Dim stations = If(Task.Run(Function() database.ReadStationInfosAsync(Nothing, False, False)).Result, New List(Of StationInfo)).
                Where(Function(s) Not params.HideStationIds.Contains(s.StationId) AndAlso (s.StationType = stationType OrElse s.StationType = StationInfo.StationTypeEnum.Playout)).ToList()
            Dim window As New SelectStationWindow(stations, params)
            ' The owner is set only while that window is visible.
            If owner IsNot Nothing AndAlso owner.IsVisible Then window.Owner = owner
            ' ShowDialog returns a nullable Boolean, so anything but True (including closing the
            ' window) gives -1.
            If window.ShowDialog() <> True Then Return -1
            ' The selection is never Nothing here, because DialogResult is set to True only when
            ' an item is selected.
            params.SelectedStationId = CType(window._List.SelectedItem, StationInfo).StationId
            Return params.SelectedStationId
        End Function
    End Class
End Namespace

Imports System.Collections.ObjectModel
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    Partial Public Class SmoothEditViewModel
        Public Property CurrentUser As MyriadUser
        ''' <summary>The address a live item is played from.</summary>
        Public Property StreamURL As String = ""
        ''' <summary>Set while the item shown has not been saved yet.</summary>
        Public Property IsNewItem As Boolean
        ''' <summary>The gain the item is played at when UseCustomPlayGain is set, in dB.</summary>
        Public Property UseCustomPlayGain As Boolean
        Public Property CustomPlayGain As Single?
        Public Property MediaItemPerStationDetails As New ObservableCollection(Of MediaItemPerStationDetails)

        Private _MyriadDatabase As MyriadDatabase
        Private _DirectoryDatabase As DirectoryDatabase

        ''' <summary>Takes the databases and user the editor works with.</summary>
        Public Function LoadInformationAsync(myriadDatabase As MyriadDatabase, directoryDatabase As DirectoryDatabase, currentUser As MyriadUser) As Task
            _MyriadDatabase = myriadDatabase
            _DirectoryDatabase = directoryDatabase
            Me.CurrentUser = currentUser
            Return Task.CompletedTask
        End Function

        ''' <summary>Writes the item to the editor's database; True when it was written.</summary>
        Public Function SaveAsync() As Task(Of Boolean)
            If _MyriadDatabase Is Nothing OrElse MediaItem Is Nothing Then Return Task.FromResult(False)
            Return Task.Run(Function() _MyriadDatabase.Media.WriteItem(MediaItem, MyriadCore6.MediaItemAdditionalInfoEnum.AllInfo, MyriadMedia.WriteMediaItemFlags.None))
        End Function

        ''' <summary>Reads the database's stations, one set of details each.</summary>
        Public Async Function ReadAllStationsAndAttributesAsync(silentMode As Boolean) As Task
            If _MyriadDatabase Is Nothing Then Return
            Dim stations = Await _MyriadDatabase.ReadStationInfosAsync(Nothing, silentMode, False)
            MediaItemPerStationDetails.Clear()
            If stations Is Nothing Then Return
            For Each station In stations
                MediaItemPerStationDetails.Add(New MediaItemPerStationDetails With {.StationId = station.StationId, .StationName = station.StationName})
            Next
        End Function
    End Class
End Namespace

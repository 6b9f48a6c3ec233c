Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadDatabaseCore6.Adverts

Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    ''' <summary>What an editor shows of the item for one station: the station and its advert lines for the item.</summary>
    Public Class MediaItemPerStationDetails
        Public Property StationId As Integer
        Public Property StationName As String = ""
        Public Property AdvertLines As New ObservableCollection(Of AdvertLine)
    End Class
End Namespace

Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class FavouritesModel
        Private WithEvents _HardwareManager As HardwareManager

        ''' <summary>The device keys that fire favourites (FavouriteControl) and show them (FavouriteStatus).</summary>
        Public Property HardwareManager As HardwareManager
            Get
                Return _HardwareManager
            End Get
            Set(value As HardwareManager)
                _HardwareManager = value
                ShowFavouritesOnDevices()
            End Set
        End Property

        Private Sub _HardwareManager_OtherDeviceLineEvent(sender As HardwareManagerBase, e As HardwareManagerBase.OtherDeviceLineEventArgs) Handles _HardwareManager.OtherDeviceLineEvent
            Dim control = TryCast(e.Assignment, FavouriteControl)
            If control IsNot Nothing AndAlso e.IsOn Then FireFavouriteByIndex(control.FavouriteIndex)
        End Sub

        ''' <summary>A device key of each favourite of the current set (its status chip, name or, on the X-Touch, player name line) is on while it holds something to play.</summary>
        Private Sub ShowFavouritesOnDevices() Handles Me.CurrentSetChanged, Me.CurrentSetFavouriteChanged
            If _HardwareManager Is Nothing Then Return
            For index = 1 To FavouritesSet.NumberFavourites
                Dim item = GetFavourite(index)
                Dim state = If(item IsNot Nothing AndAlso item.HasPlayableContent, HardwareLineStateEnum.On, HardwareLineStateEnum.Off)
                For Each device In _HardwareManager.OtherDevices
                    For Each display In {FavouriteStatus.DisplayEnum.StatusChip, FavouriteStatus.DisplayEnum.FavouriteName, FavouriteStatus.DisplayEnum.PlayerNameTop}
                        device.SetStatusLines(Of FavouriteStatus)(display, state, TimeSpan.Zero, index)
                    Next
                Next
            Next
        End Sub
    End Class
End Namespace

Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A tile that follows hardware lines; the program hands it the hardware manager.</summary>
    Public Interface IViewTileHardware
        Inherits IViewTile

        Property HardwareManager As HardwareManager
    End Interface
End Namespace

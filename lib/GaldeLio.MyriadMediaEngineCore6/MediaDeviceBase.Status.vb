Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaDeviceBase
        ''' <summary>The states a device's lookups accept besides a healthy device, as flags.</summary>
        <Flags>
        Public Enum StatusBaseEnum
            None = 0
            OpenFault = 1
        End Enum

        ''' <summary>Whether a device holds an item.</summary>
        Public Class MediaDeviceState
            Public Enum StatusEnum
                Closed
                Open
            End Enum
        End Class

        ''' <summary>A fault the device has, if any (its output or input could not be opened).</summary>
        Public Property StatusBase As StatusBaseEnum = StatusBaseEnum.None

        Public MustOverride Function GetStatus() As MediaDeviceState.StatusEnum
    End Class

    Partial Public Class MediaPlayerBase
        Public Overrides Function GetStatus() As MediaDeviceState.StatusEnum
            Return If(State.MediaItem Is Nothing, MediaDeviceState.StatusEnum.Closed, MediaDeviceState.StatusEnum.Open)
        End Function
    End Class

    Partial Public Class MediaDevices
        ''' <summary>A device's faults are all among allowedStatus.</summary>
        Private Shared Function HasOnly(device As MediaDeviceBase, allowedStatus As MediaDeviceBase.StatusBaseEnum) As Boolean
            Return (device.StatusBase And Not allowedStatus) = 0
        End Function

        Private Shared Function IsFree(device As MediaDeviceBase) As Boolean
            Return TypeOf device Is MediaRecorderAudio AndAlso CType(device, MediaRecorderAudio).Status = MediaRecorderAudio.StatusEnum.Idle
        End Function

        ''' <summary>The recorders free to take a recording whose faults are among allowedStatus.</summary>
        Public Function GetAvailableDeviceCount(allowedStatus As MediaDeviceBase.StatusBaseEnum) As Integer
            Return Devices.Values.Where(Function(d) IsFree(d) AndAlso HasOnly(d, allowedStatus)).Count
        End Function

        ''' <summary>The first fault-free recorder free to take a recording; 0 when none is.</summary>
        Public Function GetAvailableDeviceIndex(contentType As MediaContentTypesEnum) As Integer
            Return If(Devices.Values.FirstOrDefault(Function(d) IsFree(d) AndAlso d.StatusBase = MediaDeviceBase.StatusBaseEnum.None)?.Reference, 0)
        End Function

        ''' <summary>The recorder holding the item, its faults among allowedStatus; 0 when none is.</summary>
        Public Function GetDeviceIndexByMediaId(mediaId As Integer, stationId As Integer, allowedStatus As MediaDeviceBase.StatusBaseEnum) As Integer
            Return If(Devices.Values.FirstOrDefault(Function(d) TypeOf d Is MediaRecorderAudio AndAlso CType(d, MediaRecorderAudio).MediaId = mediaId AndAlso HasOnly(d, allowedStatus))?.Reference, 0)
        End Function
    End Class

    Partial Public Class MediaPlayers
        ''' <summary>The player whose current item (in its list) is the media id; Nothing when none.</summary>
        Public Function GetActualPlayerFromListPlayersByMediaId(mediaId As Integer, stationId As Integer) As MediaPlayerBase
            Return Players.Values.FirstOrDefault(Function(p) p.State.MediaItem IsNot Nothing AndAlso p.State.MediaItem.MediaId = mediaId)
        End Function
    End Class
End Namespace

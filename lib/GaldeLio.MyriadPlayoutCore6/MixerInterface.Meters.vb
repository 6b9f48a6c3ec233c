Imports GaldeLio.Multimedia6

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public MustInherit Class MixerInterface
        ''' <summary>The console's programme and control-room meters, as it last reported them.</summary>
        Public ReadOnly Property MixerMeterLevels As LevelsStructure
        Public ReadOnly Property MixerControlRoomMeterLevels As LevelsStructure

        ''' <summary>
        ''' Both levels are stored, but PropertyChanged names only MixerMeterLevels, so a listener
        ''' that shows control-room levels has to re-read them on that notice.
        ''' </summary>
        Protected Sub SetMixerMeterLevels(levels As LevelsStructure, controlRoomLevels As LevelsStructure)
            _MixerMeterLevels = levels
            _MixerControlRoomMeterLevels = controlRoomLevels
            NotifyPropertyChanged(NameOf(MixerMeterLevels))
        End Sub

        ''' <summary>The channels the console has switched to voice tracking.</summary>
        Public ReadOnly Property VtChannels As New HashSet(Of Integer)

        ''' <summary>
        ''' VtChannels is a set: adding a channel already in it, or removing one that isn't, changes
        ''' nothing, yet PropertyChanged is still raised.
        ''' </summary>
        Protected Sub FaderVtOn(index As Integer)
            VtChannels.Add(index)
            NotifyPropertyChanged(NameOf(VtChannels))
        End Sub

        Protected Sub FaderVtOff(index As Integer)
            VtChannels.Remove(index)
            NotifyPropertyChanged(NameOf(VtChannels))
        End Sub
    End Class
End Namespace

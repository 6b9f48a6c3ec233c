Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadMediaEditorCore6.UI
    ''' <summary>
    ''' Edits one timing of a media item (its length, intro, hook, extro...), kept within the
    ''' overall media length; reports each change of the timing.
    ''' </summary>
    Public Class MediaTimingEditor
        Public Event TimingChangedEvent(sender As Object, e As PropertyChangedEventArgs)

        Public ReadOnly Property Timing As MediaTiming
        Public ReadOnly Property TimingType As MediaItemTimingPointsEnum
        Public ReadOnly Property OverallMediaLength As MediaTiming

        Public Sub New(timing As MediaTiming, timingType As MediaItemTimingPointsEnum, overallMediaLength As MediaTiming)
            Me.Timing = timing
            Me.TimingType = timingType
            Me.OverallMediaLength = overallMediaLength
            Dim notifying = TryCast(timing, INotifyPropertyChanged)
            If notifying IsNot Nothing Then AddHandler notifying.PropertyChanged, Sub(sender, e) RaiseEvent TimingChangedEvent(Me, e)
        End Sub
    End Class
End Namespace

Imports System.ComponentModel
Imports GaldeLio.Common6

''' <summary>
''' The main window's docked progress bar: the progress it shows (Nothing hides it). Asked for when
''' none is shown, it gives a new progress to fill in and show.
''' </summary>
Public Class DockedProgressBarPane
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _DockedProgressBarProgressInfo As ProgressClass
    Private _IsShown As Boolean

    Public Property DockedProgressBarProgressInfo As ProgressClass
        Get
            If _DockedProgressBarProgressInfo Is Nothing Then _DockedProgressBarProgressInfo = New ProgressClass
            Return _DockedProgressBarProgressInfo
        End Get
        Set(value As ProgressClass)
            _DockedProgressBarProgressInfo = value
            IsShown = value IsNot Nothing
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DockedProgressBarProgressInfo)))
        End Set
    End Property

    ''' <summary>Whether a progress is on show.</summary>
    Public Property IsShown As Boolean
        Get
            Return _IsShown
        End Get
        Private Set(value As Boolean)
            _IsShown = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsShown)))
        End Set
    End Property
End Class

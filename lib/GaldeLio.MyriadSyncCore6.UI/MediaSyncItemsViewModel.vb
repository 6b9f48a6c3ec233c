Imports System.ComponentModel

Namespace GaldeLio.MyriadSyncCore6.Ui
    ''' <summary>A sync group as a window lists and edits it.</summary>
    Public Class MediaSyncItemsViewModel
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' The group being listed and edited. Nothing until Model is set.
        ''' </summary>
        Private _Model As MediaSyncGroupBase

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Model As MediaSyncGroupBase
            Get
                Return _Model
            End Get
            Set(value As MediaSyncGroupBase)
                ' Unlike SetupWizardPage.Status, the event is raised on every set, even when the
                ' same group is assigned again, so bindings to Model refresh each time.
                _Model = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Model)))
            End Set
        End Property
    End Class
End Namespace

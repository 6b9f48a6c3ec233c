Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
    ''' <summary>
    ''' The state of a media editor: the item being edited.
    ''' </summary>
    Partial Public Class SmoothEditViewModel
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Raised only by the MediaItem setter.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _MediaItem As MediaItem
        Public Property MediaItem As MediaItem
            Get
                Return Me._MediaItem
            End Get
            Set(value As MediaItem)
                ' The check compares references, so assigning the same instance again raises
                ' nothing. A different but equal item still raises PropertyChanged.
                If value IsNot Me._MediaItem Then
                    Me._MediaItem = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MediaItem)))
                End If
            End Set
        End Property
    End Class
End Namespace

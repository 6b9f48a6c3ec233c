Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaItem
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>Raised when a copyright detail of the item changes.</summary>
        Public Event CopyrightPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ''' <summary>Raised when one of the item's timings (length, intro, hook, extro...) changes.</summary>
        Public Event MediaTimingPropertyChangedEvent(sender As MediaTiming, e As PropertyChangedEventArgs)
        ''' <summary>Raised when a note is added to or removed from the item.</summary>
        Public Event NotesPropertyChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    End Class
End Namespace

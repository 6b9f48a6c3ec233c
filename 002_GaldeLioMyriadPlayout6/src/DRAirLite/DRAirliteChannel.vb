' Keeps the observable state of one channel as a set of flags plus a source selection and a track
' state, so listeners can follow it through INotifyPropertyChanged. Every property stores its
' value in a private field. On a set, it raises PropertyChanged with its own name, but only when
' the new value differs from the stored one. Setters do not depend on each other, so they can be
' called in any order, and assigning a value that is already stored raises nothing.
Imports System.ComponentModel

Namespace DRAirLite
Public Class DRAirliteChannel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged on the calling thread with whatever name is given, without checking
    ''' it against the class's properties. Protected Friend lets a subclass or other code in the
    ''' assembly announce a change without going through a setter.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _IsCueActive As Boolean
    Public Property IsCueActive As Boolean
        Get
            Return _IsCueActive
        End Get
        Set(value As Boolean)
            ' The Equals check guards the event, so setting True twice in a row gives one
            ' notification, not two. The field is written before the event is raised, so handlers
            ' that read IsCueActive already see the new value.
            If _IsCueActive.Equals(value) = False Then
                _IsCueActive = value
                ' The literal must match the property name exactly, because listeners look
                ' properties up by this string. Renaming the property without updating it would
                ' silently stop updates.
                NotifyPropertyChanged("IsCueActive")
            End If
        End Set
    End Property

    Private _IsChannelOn As Boolean
    Public Property IsChannelOn As Boolean
        Get
            Return _IsChannelOn
        End Get
        Set(value As Boolean)
            If _IsChannelOn.Equals(value) = False Then
                _IsChannelOn = value
                NotifyPropertyChanged("IsChannelOn")
            End If
        End Set
    End Property

    Private _IsVtChannel As Boolean
    Public Property IsVtChannel As Boolean
        Get
            Return _IsVtChannel
        End Get
        Set(value As Boolean)
            If _IsVtChannel.Equals(value) = False Then
                _IsVtChannel = value
                NotifyPropertyChanged("IsVtChannel")
            End If
        End Set
    End Property

    Private _SourceSelection As NativeMethods.SrcSelID
    Public Property SourceSelection As NativeMethods.SrcSelID
        Get
            Return _SourceSelection
        End Get
        Set(value As NativeMethods.SrcSelID)
            If _SourceSelection.Equals(value) = False Then
                _SourceSelection = value
                NotifyPropertyChanged("SourceSelection")
            End If
        End Set
    End Property

    Private _IsFaderUp As Boolean
    Public Property IsFaderUp As Boolean
        Get
            Return _IsFaderUp
        End Get
        Set(value As Boolean)
            If _IsFaderUp.Equals(value) = False Then
                _IsFaderUp = value
                NotifyPropertyChanged("IsFaderUp")
            End If
        End Set
    End Property

    Private _IsCoughing As Boolean
    Public Property IsCoughing As Boolean
        Get
            Return _IsCoughing
        End Get
        Set(value As Boolean)
            If _IsCoughing.Equals(value) = False Then
                _IsCoughing = value
                NotifyPropertyChanged("IsCoughing")
            End If
        End Set
    End Property


    Private _IsCommunicating As Boolean
    Public Property IsCommunicating As Boolean
        Get
            Return _IsCommunicating
        End Get
        Set(value As Boolean)
            If _IsCommunicating.Equals(value) = False Then
                _IsCommunicating = value
                NotifyPropertyChanged("IsCommunicating")
            End If
        End Set
    End Property

    Private _ModuleState As Boolean
    Public Property ModuleState As Boolean
        Get
            Return _ModuleState
        End Get
        Set(value As Boolean)
            If _ModuleState.Equals(value) = False Then
                _ModuleState = value
                NotifyPropertyChanged("ModuleState")
            End If
        End Set
    End Property

    Private _TrackState As NativeMethods.TrackID
    Public Property TrackState As NativeMethods.TrackID
        Get
            Return _TrackState
        End Get
        Set(value As NativeMethods.TrackID)
            ' As with the other properties, assigning the current TrackState again is ignored, so
            ' callers can assign every value they read without raising duplicate events.
            If _TrackState.Equals(value) = False Then
                _TrackState = value
                NotifyPropertyChanged("TrackState")
            End If
        End Set
    End Property

End Class
End Namespace

' Wraps one string identifier and raises PropertyChanged when its Identifier setter receives a
' different value.
Imports System.ComponentModel

Namespace Mixers
Public Class MixerChannelIdentifier
  Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  Private _Identifier As String
  Public Property Identifier As String
    Get
      Return _Identifier
    End Get
    Set(value As String)
      ' While the field is Nothing every assignment notifies, even assigning Nothing again;
      ' otherwise String.Equals decides, so a change only in letter case still notifies.
      If _Identifier Is Nothing OrElse Not _Identifier.Equals(value) Then
        _Identifier = value
        NotifyPropertyChanged(NameOf(Identifier))
      End If
    End Set
  End Property

  Sub New()
    'nothing to do
  End Sub

  Sub New(identifier As String)
    ' Writes the field directly, so constructing with an identifier raises no PropertyChanged.
    _Identifier = identifier
  End Sub

End Class

End Namespace

Imports System.ComponentModel

Namespace GaldeLio.Common6
    ''' <summary>
    ''' One action shown by a progress window: its caption, how far it has got (0 to 100) and how
    ''' it ended.
    ''' </summary>
    Public Class ProgressItem
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Neutral is the first member and so the default, so a new item starts as Neutral. The
        ''' later names are aliases that share the three values, so Passed = Success is True, and
        ''' ToString of such a value may give any of its names.
        ''' </summary>
        Public Enum SuccessEnum
            Neutral
            Success
            Failed
            [True] = Success
            None = Neutral
            Passed = Success
            Succeeded = Success
            ActionSuccessful = Success
            ActionFailed = Failed
            [Error] = Failed
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _Caption As String
        Private _Progress As Double
        Private _Success As SuccessEnum

        ''' <summary>
        ''' Each setter stores the value before it notifies, so a handler that reads the property
        ''' sees the new value.
        ''' </summary>
        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                _Caption = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Caption)))
            End Set
        End Property

        Public Property Progress As Double
            Get
                Return _Progress
            End Get
            Set(value As Double)
                ' Out-of-range values are clamped rather than rejected: 150 is stored as 100 and
                ' -5 as 0. PropertyChanged is raised on every set, even when the stored value is
                ' unchanged.
                _Progress = Math.Max(0, Math.Min(100, value))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Progress)))
            End Set
        End Property

        Public Property Success As SuccessEnum
            Get
                Return _Success
            End Get
            Set(value As SuccessEnum)
                _Success = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Success)))
            End Set
        End Property
    End Class
End Namespace

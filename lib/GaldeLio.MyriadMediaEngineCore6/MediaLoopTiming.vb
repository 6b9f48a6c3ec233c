Imports System.ComponentModel

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' A looping section of a media item: played from Start to End up to MaxLoops times. It is the
    ''' timing the engine plays as the item's LoopTiming, with a caption the editors show.
    ''' </summary>
    Public Class MediaLoopTiming
        Inherits MediaTiming
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _Caption As String = "Loop"
        Private _MaxLoops As Integer

        Public Sub New(start As TimeSpan, [end] As TimeSpan)
            MyBase.New(start, [end])
        End Sub

        Private Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Shadows Property Start As TimeSpan
            Get
                Return MyBase.Start
            End Get
            Set(value As TimeSpan)
                MyBase.Start = value
                NotifyPropertyChanged(NameOf(Start))
                NotifyPropertyChanged(NameOf(Length))
            End Set
        End Property

        Public Shadows Property [End] As TimeSpan
            Get
                Return MyBase.[End]
            End Get
            Set(value As TimeSpan)
                MyBase.[End] = value
                NotifyPropertyChanged(NameOf([End]))
                NotifyPropertyChanged(NameOf(Length))
            End Set
        End Property

        Public Shadows ReadOnly Property Length As TimeSpan
            Get
                Return [End] - Start
            End Get
        End Property

        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                _Caption = value
                NotifyPropertyChanged(NameOf(Caption))
            End Set
        End Property

        ''' <summary>How many times the section plays before the item goes on.</summary>
        Public Property MaxLoops As Integer
            Get
                Return _MaxLoops
            End Get
            Set(value As Integer)
                _MaxLoops = value
                NotifyPropertyChanged(NameOf(MaxLoops))
            End Set
        End Property

        ''' <summary>True when the section from start to end shares any time with this loop.</summary>
        Public Function Overlap(start As TimeSpan, [end] As TimeSpan) As Boolean
            Return start < Me.End AndAlso [end] > Me.Start
        End Function
    End Class
End Namespace

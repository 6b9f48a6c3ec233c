' Carries one control event as three integers (a control type, an id and a state), each exposed
' through a settable property.
Imports GaldeLio.MyriadPlayout6.DRAirence.NativeMethods

Namespace DRAirence
Public Class DRAirenceMessage

    Public Sub New(stateType As Integer, id As Integer, state As Integer)
        _stateType = stateType
        _ID = id
        _state = state
    End Sub

    Private _stateType As Integer = 0
    Public Property StateType As Integer
        Get
            Return _stateType
        End Get
        Set(value As Integer)
            _stateType = value
        End Set
    End Property

    Private _id As Integer = 0
    Public Property ID As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Private _state As Integer = 0
    Public Property State As Integer
        Get
            Return _state
        End Get
        Set(value As Integer)
            _state = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' The cast to ControlEnum prints the member name when one is defined, otherwise the
        ' number. For example, stateType 29, id 3 and state 1 give "SW_USB1_CUE.3 = 1".
        Return String.Format("{0}.{1} = {2}", CType(_stateType, ControlEnum), _id, _state)
    End Function
End Class
End Namespace

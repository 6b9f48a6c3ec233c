' Holds three integers that are plain mutable storage with no checks: a callback kind that
' NativeMethods.CallbackID can name, an index and a state value. ToString formats them as text.
Namespace DRAirLite
    Public Class DRAirliteMessage
        Private _stateType As Integer = 0
        Private _id As Integer = 0
        Private _state As Integer = 0
        Public Sub New(ByVal stateType As Integer, ByVal id As Integer, ByVal state As Integer)
            _stateType = stateType
            _id = id
            _state = state
        End Sub
        Public Property StateType As Integer
            Get
                Return _stateType
            End Get
            Set(ByVal value As Integer)
                _stateType = value
            End Set
        End Property
        Public Property ID As Integer
            Get
                Return _id
            End Get
            Set(ByVal value As Integer)
                _id = value
            End Set
        End Property
        Public Property State As Integer
            Get
                Return _state
            End Get
            Set(ByVal value As Integer)
                _state = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' The cast makes String.Format print the CallbackID name when the number is defined
            ' and the bare number otherwise. For example, stateType 97, id 2, state 1 gives
            ' "STATE_CUE.2 = 1", while stateType 50 gives "50.2 = 1".
            Return String.Format("{0}.{1} = {2}", CType(_stateType, NativeMethods.CallbackID), _id, _state)
        End Function
    End Class

End Namespace

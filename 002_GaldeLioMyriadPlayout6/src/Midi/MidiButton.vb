' Represents one MIDI button as a hardware line, keyed by its note number, with a pressed flag,
' actions and two LED states that GetState reads by display reference.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports System.Xml.Serialization

Namespace Midi
Public Class MidiButton
    Inherits OtherDeviceLineBase

    Public IsPressed As Boolean

    ''' <summary>
    ''' The array's upper bound is 1, so the list always starts with exactly two entries, for
    ''' display references 0 and 1.
    ''' </summary>
    Friend ReadOnly LedStates As New List(Of HardwareLineStateEnum)(New HardwareLineStateEnum(1) {})

    Public Actions As OtherDeviceLineActions

    Public ReadOnly NoteNumber As Integer

    Private Sub New()
        'for xml
    End Sub

    Public Sub New(noteNumber As Integer)
        Me.New()
        Me.NoteNumber = noteNumber
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0}", NoteNumber)
    End Function

    Public Overrides Function GetState(displayReference As Integer) As HardwareLineStateEnum
        ' Only references 0 and 1 index LedStates; any other reference takes the else branch.
        If ModGeneral.IsInRange(displayReference, 0, 1) Then
            Return LedStates(displayReference)
        Else
            Return -1
        End If
    End Function
End Class
End Namespace

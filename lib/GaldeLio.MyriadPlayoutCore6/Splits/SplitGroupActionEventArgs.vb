Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>An action on one split group, stamped with the time it was asked for.</summary>
    Public Class SplitGroupActionEventArgs
        Inherits SplitActionEventArgsBase

        ''' <summary>
        ''' Sets every property, ActionType included, though all stay settable afterwards; the split
        ''' manager overwrites ActionType before passing the object on, and its dump-all builds one
        ''' with -1 for group and item sequence, stamped with Date.UtcNow.
        ''' </summary>
        Public Sub New(stationId As Integer, actionType As ActionTypeEnum, groupId As Integer, itemSequence As Integer, timeStampUtc As Date)
            Me.StationId = stationId
            Me.ActionType = actionType
            Me.GroupId = groupId
            Me.ItemSequence = itemSequence
            Me.TimeStampUtc = timeStampUtc
        End Sub

        Public Property StationId As Integer
        Public Property GroupId As Integer
        Public Property ItemSequence As Integer
        Public Property TimeStampUtc As Date
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A station's playout log: its hours of log items, read and changed by the programs. A class,
    ''' not an interface, as the programs import its nested types.
    ''' </summary>
    Partial Public MustInherit Class ILog
        ''' <summary>How a log's hours were changed.</summary>
        Public Enum HoursChangeTypeEnum
            DistributeGap
            AutoFill
            RuleScheduled
            HoursDeleted
            HoursAdded
        End Enum

        ''' <summary>How a log item was changed.</summary>
        Public Enum ItemChangeTypeEnum
            ItemMediaChanged
        End Enum

        ''' <summary>Which hours of the log were changed, and how.</summary>
        Public Class LogHoursChangedEventArgs
            Inherits EventArgs

            Public ReadOnly Property ChangeType As HoursChangeTypeEnum
            Public ReadOnly Property SequenceBases As List(Of Integer)

            Public Sub New(changeType As HoursChangeTypeEnum, sequenceBases As List(Of Integer))
                Me.ChangeType = changeType
                Me.SequenceBases = sequenceBases
            End Sub
        End Class

        ''' <summary>Which log item was changed, how, and its new value.</summary>
        Public Class LogItemChangedEventArgs
            Inherits EventArgs

            Public ReadOnly Property ItemSequence As LogItemSequence
            Public ReadOnly Property ChangeType As ItemChangeTypeEnum
            Public ReadOnly Property Value As Object

            Public Sub New(itemSequence As LogItemSequence, changeType As ItemChangeTypeEnum, value As Object)
                Me.ItemSequence = itemSequence
                Me.ChangeType = changeType
                Me.Value = value
            End Sub
        End Class

        ''' <summary>The display items read between two sequences of the log.</summary>
        Public Class ReadDisplayItemsResult
            Public Property Items As New LogItems
        End Class

        Public Event HoursChangedEvent(sender As ILog, e As LogHoursChangedEventArgs)
        Public Event ItemChangedEvent(sender As ILog, e As LogItemChangedEventArgs)

        Protected Sub OnHoursChanged(e As LogHoursChangedEventArgs)
            RaiseEvent HoursChangedEvent(Me, e)
        End Sub

        Protected Sub OnItemChanged(e As LogItemChangedEventArgs)
            RaiseEvent ItemChangedEvent(Me, e)
        End Sub
    End Class
End Namespace

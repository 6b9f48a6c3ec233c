Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that asks for a station's log window, at a time, an item or a place in the log.</summary>
    Public Interface IViewTileLogEditable
        Inherits IViewTile

        Class DisplayLogViewEventArgs
            Inherits EventArgs

            Public Property Database As MyriadDatabase
            Public Property StationId As Integer
            Public Property OpenAsAdditionalWindow As Boolean
            Public Property SpecificDateTimeUtc As Date = Date.MinValue
            Public Property Item As LogItem
            Public Property SpecificItemSequence As LogItemSequence
        End Class

        Event DisplayLogView(sender As FrameworkElement, e As DisplayLogViewEventArgs)
    End Interface
End Namespace

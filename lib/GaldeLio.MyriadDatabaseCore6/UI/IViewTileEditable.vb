Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that asks the program to edit, record, import or publish items.</summary>
    Public Interface IViewTileEditable
        Inherits IViewTile

        ''' <summary>What is to be edited; the derived classes name it.</summary>
        Class EditItemEventArgs
            Inherits EventArgs
        End Class

        ''' <summary>Edit a part of a station's schedule.</summary>
        Class EditScheduleElementEventArgs
            Inherits EditItemEventArgs

            Public ReadOnly Property SchedulerElement As Schedule.IScheduleElement

            Public Sub New(element As Schedule.IScheduleElement)
                SchedulerElement = element
            End Sub
        End Class

        ''' <summary>Edit the media item with this id.</summary>
        Class EditMediaIdEventArgs
            Inherits EditItemEventArgs

            Public ReadOnly Property MediaId As Integer

            Public Sub New(mediaId As Integer)
                Me.MediaId = mediaId
            End Sub
        End Class

        ''' <summary>Files to import into the database.</summary>
        Class ImportFilesEventArgs
            Inherits EventArgs
        End Class

        Event EditItem(sender As IViewTileEditable, e As EditItemEventArgs)
        Event RecordItem(sender As IViewTileEditable, e As EditItemEventArgs)
        Event ImportFiles(sender As IViewTileEditable, e As ImportFilesEventArgs)
        Event PublishItem(sender As IViewTileEditable, e As EditItemEventArgs)
    End Interface
End Namespace

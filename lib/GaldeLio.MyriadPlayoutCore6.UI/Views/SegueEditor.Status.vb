Namespace GaldeLio.MyriadPlayoutCore6.UI
    Partial Public Class SegueEditor
        ''' <summary>Where the segue is: stopped (None), loaded and ready to play (Cued), or playing.</summary>
        Public Enum StatusEnum
            None
            Cued
            Playing
        End Enum

        Private _Status As StatusEnum

        Public ReadOnly Property Status As StatusEnum
            Get
                Return _Status
            End Get
        End Property

        ''' <summary>Sets the status; a change is sent on as the tile's notification.</summary>
        Private Sub SetStatus(value As StatusEnum)
            If _Status = value Then Return
            _Status = value
            _View.SendStatusNotification(value)
        End Sub
    End Class
End Namespace

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>
    ''' A media item and when it was last modified. Two infos are equal when both values are, so
    ''' Distinct drops an item that several sync groups return.
    ''' </summary>
    Public Class MediaItemModifiedInfo
        Public Property MediaId As Integer
        Public Property LastModifiedUtc As Date

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, MediaItemModifiedInfo)
            Return other IsNot Nothing AndAlso other.MediaId = MediaId AndAlso other.LastModifiedUtc = LastModifiedUtc
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return MediaId.GetHashCode Xor LastModifiedUtc.GetHashCode
        End Function
    End Class
End Namespace

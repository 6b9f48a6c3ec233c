Namespace GaldeLio.MyriadCore6.Directory
    ''' <summary>A thing the Myriad system knows by its own id, such as a station.</summary>
    Public MustInherit Class SystemObject
    End Class
End Namespace

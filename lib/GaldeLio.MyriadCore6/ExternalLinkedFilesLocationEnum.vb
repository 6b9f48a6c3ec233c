Namespace GaldeLio.MyriadCore6
    ''' <summary>Where a database finds the files of media items that link to outside files.</summary>
    Public Enum ExternalLinkedFilesLocationEnum
        AsLinked = 0
        UseDatabaseMap = 1
    End Enum
End Namespace

Namespace GaldeLio.Directory6
    ''' <summary>How an activity event came out.</summary>
    Public Enum DirectoryEventStatusEnum
        ''' <summary>
        ''' Success, Successful and Succeeded are separate values (1, 2 and 3), so code that tests
        ''' for a good outcome has to check each of them.
        ''' </summary>
        None
        Success
        Successful
        Succeeded
        Failure
        [Error]
        Alert
        Changed
        Debug
        LogPlayback
        Maintained
        StandBy
    End Enum

    Partial Public Class EventItem
        Public Property Status As DirectoryEventStatusEnum

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The integer ids are cast to the enums without a range check, so an id with no named
        ''' member is kept as its bare number.
        ''' </summary>
        Public Sub New(eventId As Integer, applicationAreaId As Integer, notes As String, Optional status As DirectoryEventStatusEnum = DirectoryEventStatusEnum.None)
            Me.EventId = CType(eventId, EventTemplates.CommonActivityEventIdEnum)
            Me.ApplicationAreaId = CType(applicationAreaId, EventTemplates.CommonApplicationAreaEnum)
            Me.Notes = notes
            Me.Status = status
        End Sub
    End Class
End Namespace

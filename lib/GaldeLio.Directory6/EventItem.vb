Namespace GaldeLio.Directory6
    ''' <summary>An activity event: where, what, notes, and the contact it is about.</summary>
    Partial Public Class EventItem
        Public Property ApplicationAreaId As EventTemplates.CommonApplicationAreaEnum
        Public Property EventId As EventTemplates.CommonActivityEventIdEnum
        Public Property Notes As String = ""
        Public Property ContactReference As Integer
        Public Property EventDateUtc As Date = Date.UtcNow
    End Class
End Namespace

Namespace GaldeLio.Common6
    ''' <summary>
    ''' One entry of a program's activity log: where it came from, about what, and what happened.
    ''' </summary>
    Public Structure AppLogItemStruct
        ''' <summary>
        ''' ToString writes these by name.
        ''' </summary>
        Public Enum SourceTypeEnum
            eHost
            ePlayer
            Host
            Communications
            MediaSync
            App
            Application
            PlayoutONEImport
            System
            CBIS_ITEM
            Connections
        End Enum

        Public Property SourceType As SourceTypeEnum
        Public Property Info As String
        Public Property Details As String
        Public Property TimeUtc As DateTime

        ''' <summary>
        ''' Every argument is optional; the defaults give an eHost entry with empty text.
        ''' </summary>
        Public Sub New(Optional sourceType As SourceTypeEnum = SourceTypeEnum.eHost, Optional info As String = "", Optional details As String = "")
            Me.SourceType = sourceType
            Me.Info = info
            Me.Details = details
            ' Stamped when constructed; a variable declared without New has no time set.
            TimeUtc = DateTime.UtcNow
        End Sub

        Public Overrides Function ToString() As String
            ' Fields are joined with single spaces, so an empty Info or Details leaves a double
            ' space.
            Return $"{TimeUtc:u} {SourceType} {Info} {Details}"
        End Function
    End Structure
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadMedia
        ''' <summary>
        ''' How ImportMediaFileAsync brings an audio file into a media item. The Settings.Force*
        ''' values, where set, replace what would otherwise be read from the file.
        ''' </summary>
        Public Class ImportMediaFileParams
            <Flags>
            Public Enum ImportFlags
                None = 0
                PreserveLastModifiedDate = 2
            End Enum

            Public Property Flags As ImportFlags
            ''' <summary>Only the item's details are written; the audio file is not copied.</summary>
            Public Property IsHeaderOnlyImport As Boolean
            ''' <summary>Skips reading details from .txt/.inf files beside the audio file.</summary>
            Public Property SkipAdjacentMetadataFilesCheck As Boolean
            Public ReadOnly Property Settings As New ImportMediaFileSettings

            Public Sub New(Optional flags As ImportFlags = ImportFlags.None)
                Me.Flags = flags
            End Sub
        End Class

        ''' <summary>The values an import sets on the media item; Nothing leaves a value as read from the file.</summary>
        Partial Public Class ImportMediaFileSettings
            Public Property ForceItemTitle As String
            Public Property ForceArtistNames As List(Of String)
            Public Property ForceFirstArtistName As String
            Public Property ForceAlbumTitle As String
            Public Property ForceItemDescription As String
            Public Property ForceFirstReleaseYear As Integer?
            Public Property ForceExternalReference As String
            Public Property ForceIntroEnd As TimeSpan?
            Public Property ForceExtro As TimeSpan?
            Public Property ForceHookStart As TimeSpan?
            Public Property ForceHookEnd As TimeSpan?
            Public Property ForceIsSweeper As Boolean?
            Public Property ForceStartDateUtc As Date?
            Public Property ForceEndDateUtc As Date?
            Public Property ForceISRC As String
            Public Property ForceComposer As String
            Public Property ForcePublisher As String
            Public Property ForceRecordLabel As String
            Public Property ForceRecordingNumber As String
            Public Property ForceCopyrightTitle As String
            Public Property ForceCopyrightCustom2 As String
            Public Property ForceSchedulingInhibited As Boolean?
            ''' <summary>Values of the database's custom media fields, by field Id.</summary>
            Public Property ForceCustomFields As New Dictionary(Of Integer, String)
        End Class
    End Class
End Namespace

Imports System.Data.SqlClient
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The directory event ids of actions on the media wall.</summary>
    Public NotInheritable Class SecurityLogging
        Private Sub New()
        End Sub

        Public Enum MediaWallEventIdsEnum
            Record = 100
            MediaDetailsEdited = 101
            EditingFailed = 102
        End Enum
    End Class

    Partial Public Class MyriadMedia
        ''' <summary>Records an action on a media item in the directory's history (by the current user).</summary>
        Public Sub LogActionToHistory(eventId As SecurityLogging.MediaWallEventIdsEnum, mediaId As Integer, details As String, notes As String, status As DirectoryEventStatusEnum)
            Dim directory = Database.DirectoryDatabase
            If directory Is Nothing Then Return
            Dim item As New EventItem(eventId, EventTemplates.CommonApplicationAreaEnum.PlayoutSystem, $"Media {mediaId} {notes}".Trim, details, status)
            item.ContactReference = If(Database.CurrentUser?.Reference, 0)
            directory.AddEventAsync(item)
        End Sub

        ''' <summary>The first unused Media ID in the user's personal range (from its start up to the highest ID); 0 when the user has none or it is full.</summary>
        Public Function FindFirstAvailablePersonalMediaId(user As MyriadUser, silentMode As Boolean) As Integer
            Dim startId = If(user?.MyriadPermissions?.MediaItems?.PersonalMediaRangeStartId, 0)
            If startId <= 0 Then Return 0
            Dim used = ReadIdsInUse(startId, Database.MaxMediaId, True, silentMode)
            If used Is Nothing Then Return 0
            Dim candidate = startId
            For Each id In used
                If id <> candidate Then Exit For
                candidate += 1
            Next
            Return If(candidate <= Database.MaxMediaId, candidate, 0)
        End Function

        ''' <summary>The Media IDs in use between the two, in order (with deleted items when asked); Nothing when they can't be read.</summary>
        Public Function ReadIdsInUse(startId As Integer, endId As Integer, includeDeleted As Boolean, silentMode As Boolean) As List(Of Integer)
            Try
                Dim result As New List(Of Integer)
                Using connection = Database.GetConnection(), command As New SqlCommand("SELECT MediaId FROM Media WHERE MediaId BETWEEN @StartId AND @EndId " &
                                                                                       If(includeDeleted, "UNION SELECT MediaId FROM DeletedMedia WHERE MediaId BETWEEN @StartId AND @EndId ", "") & "ORDER BY MediaId", connection)
                    command.Parameters.AddWithValue("@StartId", startId)
                    command.Parameters.AddWithValue("@EndId", endId)
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            result.Add(reader.GetInt32(0))
                        End While
                    End Using
                End Using
                Return result
            Catch ex As SqlException
                ReportError("reading the Media IDs in use", ex, silentMode)
                Return Nothing
            End Try
        End Function

        Public Function FindMediaIdByExternalReference(externalReference As String, silentMode As Boolean) As Integer
            Return Task.Run(Function() FindMediaIdByExternalReferenceAsync(externalReference, silentMode)).GetAwaiter.GetResult()
        End Function

        Public Function ReadEntireItemAsync(mediaId As Integer) As Task(Of MediaItem)
            Return Task.Run(Function() ReadEntireItem(mediaId, True))
        End Function

        ''' <summary>Copies the item (details and audio) to the other Media ID, which must be free.</summary>
        Public Async Function CopyItemAsync(sourceMediaId As Integer, destinationMediaId As Integer, owner As Object, silentMode As Boolean) As Task(Of Boolean)
            Dim item = Await ReadEntireItemAsync(sourceMediaId)
            If item Is Nothing OrElse Not IsMediaIdValid(destinationMediaId) OrElse ReadItem(destinationMediaId, True) IsNot Nothing Then Return False
            Dim source = item.MediaLocation
            item.MediaId = destinationMediaId
            If Not String.IsNullOrEmpty(source) AndAlso IO.File.Exists(source) Then
                item.MediaLocation = GetItemFilename(destinationMediaId, If(item.AudioFormat?.FormatType, AudioFormat.FormatTypeEnum.mp3))
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(item.MediaLocation))
                IO.File.Copy(source, item.MediaLocation, True)
            End If
            Return WriteItem(item, MediaItemAdditionalInfoEnum.All, WriteMediaItemFlags.None)
        End Function

        ''' <summary>Moves the item to the other Media ID (a copy, then the source is deleted).</summary>
        Public Async Function MoveItemAsync(sourceMediaId As Integer, destinationMediaId As Integer, owner As Object, silentMode As Boolean) As Task(Of Boolean)
            Return Await CopyItemAsync(sourceMediaId, destinationMediaId, owner, silentMode) AndAlso Await DeleteItemAsync(sourceMediaId, owner, silentMode)
        End Function

        ''' <summary>Keeps which of a media list's items plays next.</summary>
        Public Async Function WriteMediaListItemNextToPlayAsync(mediaId As Integer, itemIndex As Integer) As Task(Of BooleanResult)
            Dim item = Await ReadEntireItemAsync(mediaId)
            If item Is Nothing Then Return New BooleanResult(False, $"Media item {mediaId} could not be read.")
            item.SelectedRelatedMediaItemIndex = itemIndex
            Return New BooleanResult(WriteItem(item, MediaItemAdditionalInfoEnum.None, WriteMediaItemFlags.None))
        End Function

        ''' <summary>The peak (waveform) file of the item's audio.</summary>
        Public Function GetPeakFilename(mediaId As Integer) As String
            Return Multimedia6.PeakFile.GetPeakFilename(ReadItem(mediaId, True)?.MediaLocation)
        End Function

        ''' <summary>Makes the peak file of the item's audio (rescanning it when asked).</summary>
        Public Function CreatePeakFile(item As MediaItem, progress As ProgressItem, rescan As Boolean, silentMode As Boolean) As Boolean
            Return New Multimedia6.PeakFile().ReadAudioPeakFile(item.MediaLocation, rescan) = Multimedia6.PeakFile.PeakFileErrorEnum.No_Error
        End Function
    End Class
End Namespace

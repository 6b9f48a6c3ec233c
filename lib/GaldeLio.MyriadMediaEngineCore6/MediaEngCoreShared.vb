Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports Grpc.Core

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The engine's activity log: the latest entries, and an event for each new one.</summary>
    Public Class AppLogList
        Private Const MaximumItems As Integer = 1000
        Public ReadOnly Property Items As New List(Of AppLogItemStruct)
        Public Event ItemAdded(item As AppLogItemStruct)

        Public Sub Add(item As AppLogItemStruct)
            SyncLock Items
                Items.Add(item)
                If Items.Count > MaximumItems Then Items.RemoveAt(0)
            End SyncLock
            Append("AppLog " & item.ToString)
            RaiseEvent ItemAdded(item)
        End Sub

        Public Sub Add(sourceType As AppLogItemStruct.SourceTypeEnum, info As String, details As String)
            Add(New AppLogItemStruct(sourceType, info, details))
        End Sub
    End Class

    ''' <summary>What the engine's parts share: the log, folders, checks of received items, gRPC options.</summary>
    Public NotInheritable Class MediaEngCoreShared
        Private Sub New()
        End Sub

        Public Enum LoggingLevelEnum
            Normal
            Information
            eLL_Items
            eLL_Actions
        End Enum

        Public Enum MyriadVersionEnum
            Myriad5
            Myriad6
            Myriad6Utility
            Version6 = Myriad6
        End Enum

        Public Enum ResolveActualMediaToPlayOptionsEnum
            eNone
        End Enum

        Public Enum GetGrpcOptionsEnum
            Standard
            Server_Callback
            ForServer
        End Enum

        Public Shared ReadOnly Property AppLog As New AppLog

        ''' <summary>The profile's folder of local files for a Myriad version.</summary>
        Public Shared Function GetMyriadLocalFilesDirectory(profileName As String, version As MyriadVersionEnum) As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Profiles", profileName, If(version = MyriadVersionEnum.Myriad5, "Myriad v5", "Myriad v6"))
        End Function

        ''' <summary>Throws when a received item can't be played.</summary>
        Public Shared Sub ValidateReceivedMediaItem(item As MediaItem)
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            If item.Duration < TimeSpan.Zero Then Throw New ArgumentOutOfRangeException(NameOf(item.Duration))
        End Sub

        Public Shared Sub ValidateReceivedMediaList(list As MediaList)
            If list Is Nothing Then Throw New ArgumentNullException(NameOf(list))
            For Each entry In list.Items.Where(Function(i) Not i.IsPause)
                ValidateReceivedMediaItem(entry.MediaItem)
            Next
        End Sub

        ''' <summary>What a custom select item resolves to: all its items, or the one to play.</summary>
        Public Class ResolveResult
            Public Property ItemsList As List(Of MediaListItem)
            Public Property ItemToPlay As MediaListItem
        End Class

        Private Shared ReadOnly _LastPlayedUtc As New Dictionary(Of Integer, DateTime)

        ''' <summary>
        ''' A collection plays all its items; a list plays its related item that is next to play; a
        ''' rotation plays the one of its items played least recently, which counts as played at utcNow.
        ''' </summary>
        Public Shared Function ResolveActualMediaToPlay(item As MediaItem, station As Object, log As Object, utcNow As DateTime, options As ResolveActualMediaToPlayOptionsEnum) As ResolveResult
            Dim candidates = If(item.RotationItems, New List(Of MediaItem))
            If item.SelectedRelatedMediaItemIndex >= 0 AndAlso item.SelectedRelatedMediaItemIndex < item.RelatedMediaItems.Count Then candidates = candidates.Where(Function(c) c.MediaId = item.RelatedMediaItems(item.SelectedRelatedMediaItemIndex)).ToList
            Select Case item.ContentType
                Case MediaContentTypesEnum.eCustomSelectRotationCollection, MediaContentTypesEnum.eCustomSelectTypeCollection
                    Return New ResolveResult With {.ItemsList = candidates.Select(Function(c) New MediaListItem With {.MediaItem = c}).ToList}
                Case Else
                    SyncLock _LastPlayedUtc
                        Dim chosen = candidates.OrderBy(Function(c) If(_LastPlayedUtc.ContainsKey(c.MediaId), _LastPlayedUtc(c.MediaId), DateTime.MinValue)).FirstOrDefault
                        If chosen Is Nothing Then Return New ResolveResult
                        _LastPlayedUtc(chosen.MediaId) = utcNow
                        Return New ResolveResult With {.ItemToPlay = New MediaListItem With {.MediaItem = chosen}}
                    End SyncLock
            End Select
        End Function

        ''' <summary>Channel options: large messages, and keepalive pings for the callback channels.</summary>
        Public Shared Function GetGrpcOptions(kind As GetGrpcOptionsEnum) As List(Of ChannelOption)
            Dim options As New List(Of ChannelOption) From {
                New ChannelOption(ChannelOptions.MaxReceiveMessageLength, 64 * 1024 * 1024),
                New ChannelOption(ChannelOptions.MaxSendMessageLength, 64 * 1024 * 1024)}
            If kind <> GetGrpcOptionsEnum.Standard Then
                options.Add(New ChannelOption("grpc.keepalive_time_ms", 20000))
                options.Add(New ChannelOption("grpc.keepalive_permit_without_calls", 1))
            End If
            Return options
        End Function
    End Class
End Namespace

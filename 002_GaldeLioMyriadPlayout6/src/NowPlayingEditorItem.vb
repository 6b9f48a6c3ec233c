' Wraps one now-playing log item as a bindable editor row and raises PropertyChanged so a bound
' view refreshes when the item, its position or its first three artist names change. The LogItem
' setter is the main entry point: it makes sure a MediaItem exists and re-announces the artist
' names, because those are read from the item's Artists list. The item-type command sets the type
' on the MediaItem and then derives the log item's own type from it.
Imports System.ComponentModel
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports Prism.Commands

Public Class NowPlayingEditorItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Private _LogItem As New LogItem
    Public Property LogItem As LogItem
        Get
            ' A missing item is replaced on read, so code such as SelectItemType can always reach
            ' LogItem.MediaItem.
            If _LogItem Is Nothing Then
                _LogItem = New LogItem With {.MediaItem = New MediaItem}
            End If
            Return _LogItem
        End Get
        Set(value As LogItem)
            ' Assigning an equal item raises no notifications. A Nothing value is stored as is and
            ' replaced on the next read.
            If _LogItem Is Nothing OrElse Not _LogItem.Equals(value) Then
                If value IsNot Nothing AndAlso value.MediaItem Is Nothing Then
                    value.MediaItem = New MediaItem
                End If
                _LogItem = value
                NotifyPropertyChanged("LogItem")
                ' The artist names are computed from the new item's list, so bindings must re-read
                ' them too.
                NotifyPropertyChanged("Artist1Name")
                NotifyPropertyChanged("Artist2Name")
                NotifyPropertyChanged("Artist3Name")
            End If
        End Set
    End Property
    Private _ItemIndex As Integer
    Public Property ItemIndex As Integer
        Get
            Return _ItemIndex
        End Get
        Set(value As Integer)
            If Not _ItemIndex.Equals(value) Then
                _ItemIndex = value
                NotifyPropertyChanged("ItemIndex")
            End If
        End Set
    End Property

    Private _SelectItemTypeCommand As New DelegateCommand(Of MediaItemTypes?)(AddressOf SelectItemType, AddressOf CanSelectItemType)

    Public ReadOnly Property SelectItemTypeCommand As DelegateCommand(Of MediaItemTypes?)
        Get
            Return _SelectItemTypeCommand
        End Get
    End Property

    Private Function CanSelectItemType(item As MediaItemTypes?) As Boolean
        Return True
    End Function

    Private Sub SelectItemType(item As MediaItemTypes?)
        ' A Nothing argument leaves the item unchanged.
        If item.HasValue Then
            If LogItem.MediaItem Is Nothing Then
                LogItem.MediaItem = New MediaItem
            End If
            LogItem.MediaItem.ItemType = item.Value
            ' This must follow the line above, because the log item's type is derived from the
            ' MediaItem's type.
            LogItem.ItemType = MediaEngCoreShared.GetMyriadItemTypeFromMediaItem(LogItem.MediaItem)
        End If
    End Sub

    Public Property Artist1Name As String
        Get
            ' A missing slot reads as an empty string instead of throwing.
            If _LogItem Is Nothing Then Return ""
            If _LogItem.Artists.Count < 1 Then Return ""
            Return _LogItem.Artists.Item(0).ArtistName
        End Get
        Set(value As String)
            If _LogItem IsNot Nothing Then
                With _LogItem
                    ' Pads the list with empty entries until the slot exists. For example, with
                    ' one artist, a set adds no entries here, because this setter only needs index
                    ' 0.
                    While .Artists.Count < 1
                        .AddArtist(0, "")
                    End While
                    ' Replaces the whole entry with a new ArtistInfo built from 0 and the name.
                    ' This raises a notification even if the name is unchanged.
                    .Artists.Item(0) = New ArtistInfo(0, value)
                End With
                NotifyPropertyChanged("Artist1Name")
            End If
        End Set
    End Property

    Public Property Artist2Name As String
        Get
            If _LogItem Is Nothing Then Return ""
            If _LogItem.Artists.Count < 2 Then Return ""
            Return _LogItem.Artists.Item(1).ArtistName
        End Get
        Set(value As String)
            If _LogItem IsNot Nothing Then
                With _LogItem
                    While .Artists.Count < 2
                        ' Starting from one artist, this adds one empty entry so that index 1
                        ' exists.
                        .AddArtist(0, "")
                    End While
                    .Artists.Item(1) = New ArtistInfo(0, value)
                End With
                NotifyPropertyChanged("Artist2Name")
            End If
        End Set
    End Property

    Public Property Artist3Name As String
        Get
            If _LogItem Is Nothing Then Return ""
            If _LogItem.Artists.Count < 3 Then Return ""
            Return _LogItem.Artists.Item(2).ArtistName
        End Get
        Set(value As String)
            If _LogItem IsNot Nothing Then
                With _LogItem
                    While .Artists.Count < 3
                        ' Starting from one artist, this adds two empty entries (count 3) before
                        ' index 2 is written.
                        .AddArtist(0, "")
                    End While
                    .Artists.Item(2) = New ArtistInfo(0, value)
                End With
                NotifyPropertyChanged("Artist3Name")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeping this private means callers must always supply an index and an item.
    ''' </summary>
    Private Sub New()

    End Sub
    Public Sub New(itemIndex As Integer, logItem As LogItem)
        ' Assigns through the properties so the MediaItem guard and change notifications run.
        Me.ItemIndex = itemIndex
        Me.LogItem = logItem
    End Sub
End Class

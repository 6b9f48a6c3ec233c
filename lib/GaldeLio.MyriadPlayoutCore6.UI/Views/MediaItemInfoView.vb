Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media item information tile: the details of the item shown, which it can play (and pause or stop) in one of the engine's players.</summary>
    Public Class MediaItemInfoView
        Inherits ViewTileBase
        Implements IViewTileDatabase, IViewTileEngine

        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

        ''' <summary>The item's pages, by the name a command opens them with (the first for Nothing).</summary>
        Private Shared ReadOnly PageNames As String() = {"Properties", "Disco", "Poll", "Web", "Comment", "ProgramAuditions"}

        ''' <summary>
        ''' A read-only auto-property. DisplayItemAsync sets it through the backing field _Item.
        ''' </summary>
        Public ReadOnly Property Item As MediaItem
        Public ReadOnly Property Pages As New TabControl
        ''' <summary>
        ''' This tab is added after the PageNames tabs, so SelectPage never opens it.
        ''' DisplayItemAsync fills it through its "Warnings" header.
        ''' </summary>
        Public ReadOnly Property WarningsTabItem As New TabItem With {.Header = "Warnings", .Content = New ListBox}
        ''' <summary>
        ''' Both commands share PlayAsync. A first press plays, and a press while playing pauses
        ''' (here) or stops (PlayStopCommand). DelegateCommand discards the returned task.
        ''' </summary>
        Public ReadOnly Property PlayPauseCommand As New DelegateCommand(Sub() PlayAsync(True))
        Public ReadOnly Property PlayStopCommand As New DelegateCommand(Sub() PlayAsync(False))

        ''' <summary>
        ''' The player that has Item cued. A pause keeps it, so the next press plays again without
        ''' cueing. Only StopAsync clears it.
        ''' </summary>
        Private _Player As MediaPlayerBase
        Private _IsPlaying As Boolean

        Sub New()
            For Each page In PageNames
                ' Each page gets its own ListBox. The header doubles as the page key passed to
                ' GetPageLines.
                Pages.Items.Add(New TabItem With {.Header = page, .Content = New ListBox})
            Next
            Pages.Items.Add(WarningsTabItem)
            Content = Pages
        End Sub

        ''' <summary>Opens the page that optionTabs names; Nothing or another name opens the properties.</summary>
        Public Sub SelectPage(optionTabs As String)
            ' IndexOf gives -1 for Nothing or an unknown name, and Max turns that into 0, the
            ' Properties tab.
            Pages.SelectedIndex = Math.Max(0, Array.IndexOf(PageNames, optionTabs))
        End Sub

        Public Async Function DisplayItemAsync(item As MediaItem) As Task(Of Boolean)
            ' Any player holding the previous item is closed first, so the new item cannot be
            ' played through it.
            Await StopAsync()
            _Item = item
            ' Refills every tab, including Warnings, from its header text.
            For Each page As TabItem In Pages.Items
                CType(page.Content, ListBox).ItemsSource = GetPageLines(CStr(page.Header))
            Next
            ' For Nothing, every page shows an empty list and the result is False.
            Return item IsNot Nothing
        End Function

        ''' <summary>The lines of the item on a page: its summary, then what it holds for that page.</summary>
        Public Function GetPageLines(page As String) As List(Of String)
            Dim lines As New List(Of String)
            If Item Is Nothing Then Return lines
            lines.Add(Item.Summary)
            ' Poll, Web and ProgramAuditions fill no fields, so those pages show only the summary.
            Dim fields As New Dictionary(Of String, Object)
            Select Case page
                Case "Properties"
                    fields = New Dictionary(Of String, Object) From {{"Type", Item.ItemType}, {"Length", Item.Duration}, {"File", Item.MediaLocation}, {"External reference", Item.ExternalReference}}
                Case "Disco"
                    ' A year of zero or less becomes Nothing, so the filter below leaves it out.
                    fields = New Dictionary(Of String, Object) From {{"Album", Item.AlbumTitle}, {"Year", If(Item.FirstReleaseYear > 0, CObj(Item.FirstReleaseYear), Nothing)}, {"Label", Item.RecordLabel},
                        {"Recording number", Item.RecordingNumber}, {"ISRC", Item.ISRC}, {"Composer", Item.Composer}, {"Publisher", Item.Publisher}}
                Case "Comment"
                    ' Notes that are Nothing or empty are skipped.
                    lines.AddRange(Item.Notes.Select(Function(n) n.Notes).Where(Function(n) Not String.IsNullOrEmpty(n)))
                Case "Warnings"
                    If Not Item.HasPlayableContent Then lines.Add("Nothing to play")
            End Select
            ' Fields whose value is Nothing or prints as "" are skipped. For example, an empty
            ' ISRC adds no line.
            lines.AddRange(From f In fields Where f.Value IsNot Nothing AndAlso f.Value.ToString <> "" Select $"{f.Key}: {f.Value}")
            Return lines
        End Function

        ''' <summary>Plays the item; while it plays, pauses it (pause True) or stops it.</summary>
        Private Async Function PlayAsync(pause As Boolean) As Task(Of Boolean)
            ' The flag is cleared before the await, so a press while pausing or stopping tries to
            ' play again. The If operator evaluates only the chosen branch, so only a pause or a
            ' close runs.
            If _IsPlaying Then
                _IsPlaying = False
                Return If(pause, Await _Player.PauseAsync(ActionSourceEnum.eAutomation), Await StopAsync())
            End If
            If Item Is Nothing Then Return False
            If _Player Is Nothing Then
                ' A player is requested and cued only when none is held. Failing to get one or to
                ' cue the item returns False.
                _Player = MediaEngine?.MediaPlayers.GetAvailablePlayer(MyriadCore6.MediaContentTypesEnum.Audio)
                If _Player Is Nothing OrElse Not Await _Player.CueItemAsync(Item, Nothing) Then Return False
            End If
            ' The flag follows PlayAsync's result, so after a failed play the next press tries to
            ' play again.
            _IsPlaying = Await _Player.PlayAsync(ActionSourceEnum.eAutomation)
            Return _IsPlaying
        End Function

        Private Async Function StopAsync() As Task(Of Boolean)
            ' State is cleared before CloseAsync is awaited, so PlayAsync cannot reuse the player
            ' while it closes.
            _IsPlaying = False
            Dim player = _Player
            _Player = Nothing
            ' Reports True when there was no player to close.
            Return player Is Nothing OrElse Await player.CloseAsync(ActionSourceEnum.eAutomation)
        End Function

        Public Overrides Sub StopTile(unloading As Boolean)
            ' The task is not awaited, so StopTile returns before the player finishes closing.
            StopAsync()
        End Sub
    End Class
End Namespace

Imports System.Net
Imports System.Net.Http
Imports System.Security.Claims
Imports System.Web.Http.Controllers
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

''' <summary>
''' The tests in the "ApiKeys" collection share the static read and write key lists of
''' AuthorizeByApiKeyAttribute, and xUnit runs the tests of one collection one after another, so
''' their clearing and filling never interleave.
''' </summary>
<Collection("ApiKeys")>
Public Class CommandRulesTests

    ''' <summary>Values with "(" are commands: their return value takes part in the condition.</summary>
    Private Shared Function NewParser(values As Dictionary(Of String, Object)) As Parser
        ' Every value the parser asks for goes through this callback: a token without "(" comes
        ' back as it is, so "12" or "0" compares as itself, and a command is looked up in the
        ' given dictionary.
        Return New Parser With {.GetValueCallback = Function(item, e)
                                                        If Not item.Contains("(") Then Return item
                                                        ' "Abort()" sets Cancel on the event arguments,
                                                        ' which the second test expects to end the parse as
                                                        ' a failure with LastError set.
                                                        If item = "Abort()" Then e.Cancel = True
                                                        ' A command missing from the dictionary gives
                                                        ' Nothing rather than throwing.
                                                        Return If(values.ContainsKey(item), values(item), Nothing)
                                                    End Function}
    End Function

    <Fact>
    Public Sub IfBlocksKeepTheLinesOfTheBranchThatHolds()
        ' With the hour at 9 the first test fails and the #elseif holds, giving Log.Nine. Inside
        ' that branch "No" does not equal "yes", so the nested #else keeps Qae.Stop, and the outer
        ' #else is skipped.
        Dim parser = NewParser(New Dictionary(Of String, Object) From {{"System.GetHour()", 9}, {"System.IsMyriadLive()", True}, {"System.Question(Go?)", "No"}})
        Dim lines As New List(Of String) From {
            "#if System.GetHour() >= 12", "Log.Afternoon", "#elseif System.GetHour() = 9", "Log.Nine",
            "#if System.Question(Go?) == ""yes""", "Qae.Go", "#else", "Qae.Stop", "#endif",
            "#else", "Log.Morning", "#endif",
            "#if System.IsMyriadLive()", "Players.Play(1)", "#endif", "#if 0", "Players.Play(2)", "#endif"}

        ' Parse returns True on success and leaves the kept lines in Result, in their original
        ' order.
        Assert.True(parser.Parse(lines))
        ' Players.Play(1) is kept because System.IsMyriadLive() gives True, while "#if 0" drops
        ' Players.Play(2). No directive line appears in Result.
        Assert.Equal({"Log.Nine", "Qae.Stop", "Players.Play(1)"}, parser.Result.ToArray())
    End Sub

    <Fact>
    Public Sub UnbalancedOrCancelledIfBlocksFail()
        Dim parser = NewParser(New Dictionary(Of String, Object))
        ' An #if with no closing #endif fails.
        Assert.False(parser.Parse(New List(Of String) From {"#if 1", "Qae.Go"}))
        ' An #endif with no open #if fails.
        Assert.False(parser.Parse(New List(Of String) From {"Qae.Go", "#endif"}))
        ' A second #else in one block fails.
        Assert.False(parser.Parse(New List(Of String) From {"#if 1", "#else", "#else", "#endif"}))
        ' Cancelling from the callback fails the parse even though the condition's value is never
        ' compared.
        Assert.False(parser.Parse(New List(Of String) From {"#if Abort() = 1", "Qae.Go", "#endif"}))
        ' The same parser is reused across these calls, so LastError here comes from the cancelled
        ' parse just before.
        Assert.NotEmpty(parser.LastError)
        ' A condition inside a branch that does not hold is not asked for.
        Assert.True(parser.Parse(New List(Of String) From {"#if 0", "#if Abort()", "#endif", "#endif"}))
    End Sub

    <Fact>
    Public Sub HandlersNamesForOneOutcomeDecideAlike()
        ' A default PerformResult counts as a success, and so do Successful and MapToReceiver.
        Assert.True(New PerformResult().IsSuccess)
        Assert.True(New PerformResult(PerformResult.ResultEnum.Successful).IsSuccess)
        Assert.True(New PerformResult(PerformResult.ResultEnum.MapToReceiver).IsSuccess)
        ' fail and NotOK are two names for one enum value, as are invalidCommand and verb_missing.
        Assert.Equal(PerformResult.ResultEnum.fail, PerformResult.ResultEnum.NotOK)
        Assert.Equal(PerformResult.ResultEnum.invalidCommand, PerformResult.ResultEnum.verb_missing)
        ' NoError does not count as a success for IsSuccess, unlike Successful.
        Assert.False(New PerformResult(PerformResult.ResultEnum.NoError).IsSuccess)
    End Sub

    ''' <summary>
    ''' Players.Play waits for its player to start, which the program's players raise within the play
    ''' itself; QuickPause (and PausePlay) waits for the item to play to its end.
    ''' </summary>
    <Fact>
    Public Async Function PlayerCommandsWaitForTheirPlayersStartOrEnd() As Task
        ' The same standalone player is reused for both verbs.
        Dim player = Await MediaEngineTests.CreatePlayerAsync()
        ' WaitForPlayerAsync is non-public, so it is reached by reflection; its arguments are the
        ' verb, the player, the media id to wait on and a CancellationTokenSource.
        Dim waitForPlayer = GetType(MyriadPlayout6.Commands.Processor).GetMethod("WaitForPlayerAsync", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For Each verb In {ProcessorBase.PlayersCommandTypeEnum.Play, ProcessorBase.PlayersCommandTypeEnum.QuickPause}
            ' Each pass cues and plays a fresh one-second item with MediaId 7, so the wait is
            ' asked about a player already running that item.
            Assert.True(Await player.CueItemAsync(New MediaItem With {.MediaId = 7, .Duration = TimeSpan.FromSeconds(1)}, Nothing))
            Assert.True(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User))
            ' Invoke hands back the method's Task without awaiting it.
            Dim wait = CType(waitForPlayer.Invoke(New MyriadPlayout6.Commands.Processor(), {verb, player, 7, New Threading.CancellationTokenSource()}), Task)
            ' Play is satisfied because the player has already started, so its wait finishes
            ' inside 300 ms. QuickPause must still be pending then, because the item has about a
            ' second left.
            Assert.Equal(verb = ProcessorBase.PlayersCommandTypeEnum.Play, Await Task.WhenAny(wait, Task.Delay(300)) Is wait)
            ' Either wait must finish within five seconds; for QuickPause that is when the
            ' one-second item ends.
            Assert.Same(wait, Await Task.WhenAny(wait, Task.Delay(5000)))
            ' Closing empties the player so that the next pass can cue again.
            Await player.CloseAsync()
            ' An empty player's MediaId is 0, which the Players commands read as empty.
            Assert.Equal(0, player.MediaId)
        Next
    End Function

    ''' <summary>
    ''' Returns 0 when the attribute lets the call through, because it set no Response. Otherwise it
    ''' returns the HTTP status code the attribute answered with, such as 401.
    ''' </summary>
    Private Shared Function Authorize(attribute As AuthorizeByApiKeyAttribute, url As String, Optional headerKey As String = Nothing, Optional authenticated As Boolean = False) As Integer
        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
        ' The key can come in the ApiKey header or in the apiKey query string; the calls below use
        ' both.
        If headerKey IsNot Nothing Then request.Headers.Add("ApiKey", headerKey)
        Dim context As New HttpActionContext(New HttpControllerContext With {.Request = request}, New ReflectedHttpActionDescriptor())
        ' A ClaimsIdentity given an authentication type counts as authenticated, which stands for
        ' a user token here.
        If authenticated Then context.RequestContext.Principal = New ClaimsPrincipal(New ClaimsIdentity("user"))
        attribute.OnAuthorization(context)
        Return If(context.Response Is Nothing, 0, CInt(context.Response.StatusCode))
    End Function

    <Fact>
    Public Sub ApiKeysGateReadAndWriteCalls()
        Dim read As New AuthorizeByApiKeyAttribute()
        Dim write As New AuthorizeByApiKeyAttribute With {.NeedsWritePermission = True}
        Dim preview As New AuthorizeByApiKeyAttribute With {.NeedsWritePermission = True, .AllowAccessViaUserToken = True}
        ' Clearing first keeps the test independent of any keys left in the shared lists.
        AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Clear()
        AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Clear()
        Try
            ' With both lists empty, even a write call is let through.
            Assert.Equal(0, Authorize(write, "http://localhost/api/Commands/Execute"))

            ' As the web service host sets them: the write key also reads.
            AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.AddRange({"r", "w"})
            AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Add("w")
            ' Once keys exist, a call without one is refused with 401.
            Assert.Equal(401, Authorize(read, "http://localhost/api/Application/GetStatus"))
            Assert.Equal(0, Authorize(read, "http://localhost/api/Application/GetStatus?apiKey=r"))
            ' "w" reads because it was added to the read list as well as to the write list.
            Assert.Equal(0, Authorize(read, "http://localhost/api/Application/GetStatus", "w"))
            ' A read-only key on a write endpoint gets 401.
            Assert.Equal(401, Authorize(write, "http://localhost/api/Commands/Execute?apiKey=r"))
            Assert.Equal(0, Authorize(write, "http://localhost/api/Commands/Execute", "w"))
            ' AllowAccessViaUserToken alone does not pass a call that has neither a key nor an
            ' authenticated user.
            Assert.Equal(401, Authorize(preview, "http://localhost/api/MediaPreview/ClearMediaPreview"))
            ' An authenticated principal passes in place of a key.
            Assert.Equal(0, Authorize(preview, "http://localhost/api/MediaPreview/ClearMediaPreview", authenticated:=True))
        Finally
            ' The lists are emptied in Finally, so a failed assertion leaves no keys for later
            ' tests in the collection.
            AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Clear()
            AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Clear()
        End Try
    End Sub

End Class

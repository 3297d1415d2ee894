Imports i2PTr

''' <summary>
''' Every test gets a new platform with the two registered users, disposed afterwards.
''' </summary>
Public Class WatchPartyTests
    Implements IDisposable

    Private ReadOnly platform As New WatchPartyPlatform()

    Public Sub New()
        platform.InitializePlatform()
        platform.RegisterUser("u1", "Ann")
        platform.RegisterUser("u2", "Bob")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        platform.Dispose()
    End Sub

    ''' <summary>
    ''' The start time lies a minute in the past, so the party is due at the next scheduler tick.
    ''' The party comes back as Object, so members such as Name and IsStarted are resolved by late
    ''' binding at run time.
    ''' </summary>
    Private Function CreateParty(Optional name As String = "Final") As Object
        platform.CreateWatchParty(name, "u1", DateTime.UtcNow.AddMinutes(-1))
        Return platform.GetActiveWatchParties().Last()
    End Function

    <Fact>
    Public Sub PartiesAreCreatedStartedAndEndedByTheScheduler()
        Assert.Throws(Of ArgumentException)(Sub() platform.CreateWatchParty("", "u1", DateTime.UtcNow))
        Assert.Throws(Of ArgumentException)(Sub() platform.CreateWatchParty("Final", "", DateTime.UtcNow))
        Dim party = CreateParty()
        Assert.Equal("Final", party.Name)
        ' The party does not start on its own, though its start time has passed; only a scheduler
        ' tick starts it.
        Assert.False(party.IsStarted)

        platform.CreateWatchParty("Later", "u1", DateTime.UtcNow.AddHours(2))
        Dim later = platform.GetActiveWatchParties().Last()

        ' The timer handler is called directly, twice; the second tick must neither duplicate nor
        ' drop a party, so the count stays 2.
        platform.OnSchedulerElapsed(Nothing, Nothing)
        platform.OnSchedulerElapsed(Nothing, Nothing)
        Assert.True(party.IsStarted)
        Assert.False(later.IsStarted)
        Assert.Equal(2, platform.GetActiveWatchParties().Count)

        platform.EndWatchParty(party)
        ' Ending a party removes it from the active list and clears its IsActive flag.
        Assert.Same(later, Enumerable.Single(platform.GetActiveWatchParties()))
        Assert.False(party.IsActive)
    End Sub

    <Fact>
    Public Sub UserSessionsAndPreferences()
        Dim user = platform.GetUser("u1")
        Assert.Equal("Ann", user.Username)
        ' New users get the default "video_quality" of "auto".
        Assert.Equal("auto", user.Preferences("video_quality"))
        Assert.True(platform.IsUserAuthenticated("u1"))
        Assert.False(platform.IsUserAuthenticated("nobody"))

        platform.HandleUserSession("u1", WatchPartyPlatform.SessionAction.Login)
        Assert.True(user.IsOnline)
        Assert.True(DateTime.UtcNow - CDate(user.LastLogin) < TimeSpan.FromMinutes(1))
        platform.OnSchedulerElapsed(Nothing, Nothing)
        ' A scheduler tick does not take a user offline right after login.
        Assert.True(user.IsOnline)
        platform.HandleUserSession("u1", WatchPartyPlatform.SessionAction.Update)
        Assert.True(DateTime.UtcNow - CDate(user.LastActivity) < TimeSpan.FromMinutes(1))
        platform.HandleUserSession("u1", WatchPartyPlatform.SessionAction.Logout)
        Assert.False(user.IsOnline)
        ' An unknown user gets an InvalidOperationException rather than being ignored.
        Assert.Throws(Of InvalidOperationException)(Sub() platform.HandleUserSession("nobody", WatchPartyPlatform.SessionAction.Login))

        platform.UpdateUserPreferences("u1", New Dictionary(Of String, String) From {{"video_quality", "1080"}, {"theme", "dark"}})
        Assert.Equal("1080", user.Preferences("video_quality"))
        Assert.Equal("dark", user.Preferences("theme"))
        ' Preferences are merged: the given keys are overwritten or added, and the default
        ' "chat_notifications" of "on" stays.
        Assert.Equal("on", user.Preferences("chat_notifications"))
    End Sub

    <Fact>
    Public Sub InvitedUsersChatInOrder()
        Dim party = CreateParty()
        ' u2 is not a participant yet, so this message must be dropped.
        platform.SendChatMessage("u2", "Not invited yet", party.PartyId)
        platform.InviteUserToParty(party.PartyId, "u2")
        Assert.Contains("u2", CType(party.Participants, List(Of String)))

        platform.SendChatMessage("u2", "Goal!", party.PartyId)
        platform.SendChatMessage("stranger", "Hi", party.PartyId)
        platform.SendChatMessage("u2", "", party.PartyId)
        platform.SendChatMessage("u1", "What a strike", party.PartyId)
        platform.SendChatMessage("u1", "Elsewhere", "other-party")

        Dim history = platform.GetChatHistory(party.PartyId, 10)
        ' The stranger's, the empty and the other party's messages are dropped; the two valid ones
        ' stay in the order sent.
        Assert.Equal({"Goal!", "What a strike"}, history.Select(Function(m) CStr(m.Content)))
        Assert.Equal("u2", history(0).UserId)
        ' The second argument caps the history, so a limit of 1 returns one message.
        Assert.Single(platform.GetChatHistory(party.PartyId, 1))
    End Sub

    <Fact>
    Public Sub InvitesRoundTrip()
        Dim party = CreateParty()
        Assert.Equal("", platform.GenerateInviteLink("missing", "u1"))
        Dim invite = platform.GenerateInviteLink(party.PartyId, "u1")
        ' The invite is JSON text that carries the party id, an "Expiry" field and a "Token"
        ' field.
        Assert.Contains(CStr(party.PartyId), invite)
        Assert.True(platform.ValidateInvite(invite))
        Assert.False(platform.ValidateInvite("{not json"))
        ' "Expiry":" is 10 characters long, so the cut falls just after its opening quote; the
        ' tail resumes 2 characters before "Token": at the closing quote and the comma, so only
        ' the date is replaced.
        Dim expired = invite.Substring(0, invite.IndexOf("""Expiry"":""") + 10) & "2000-01-01T00:00:00Z" & invite.Substring(invite.IndexOf("""Token"":") - 2)
        Assert.False(platform.ValidateInvite(expired))
        ' "Token":" is 9 characters long; the original token is replaced with a new GUID and the
        ' JSON closed again, assuming the token is the last field.
        Dim forged = invite.Substring(0, invite.IndexOf("""Token"":""") + 9) & Guid.NewGuid().ToString() & """}"
        Assert.False(platform.ValidateInvite(forged))
    End Sub

    <Fact>
    Public Sub QualityAndAnalytics()
        Dim party = CreateParty()
        Assert.Equal(480, platform.GetRecommendedQuality("nobody", party.PartyId))
        ' The expected quality is 480 for a non-participant and 360 for the host.
        Assert.Equal(360, platform.GetRecommendedQuality("u1", party.PartyId))
        Dim other = CreateParty("Other")
        platform.InviteUserToParty(party.PartyId, "u2")
        platform.SendChatMessage("u2", "Goal!", party.PartyId)
        platform.SendChatMessage("u2", "Save!", party.PartyId)
        platform.SendChatMessage("u1", "Elsewhere", other.PartyId)
        ' The tick starts both parties; the other party's creation and its message must not count
        ' towards the first party.
        platform.OnSchedulerElapsed(Nothing, Nothing)

        Dim analytics = platform.GetPartyAnalytics(party.PartyId)
        ' The first party's analytics hold only its own events: one creation, one start and u2's
        ' two messages.
        Assert.Equal(New Dictionary(Of String, Object) From {{"WatchPartyCreated", 1}, {"WatchPartyStarted", 1}, {"ChatMessageSent", 2}}, analytics)
    End Sub
End Class

Imports System.Drawing
Imports i2PTr

''' <summary>
''' Every test gets a new platform with the same party, disposed afterwards. The three messages are
''' expected to score one positive, one negative and one neutral.
''' </summary>
Public Class WatchPartyEngagementTests
    Implements IDisposable

    Private ReadOnly platform As New WatchPartyPlatform()
    Private ReadOnly partyId As String

    ' A party hosted by u1 with u1 and u2 invited, and three chat messages.
    Public Sub New()
        platform.InitializePlatform()
        platform.RegisterUser("u1", "Ann")
        platform.RegisterUser("u2", "Bob")
        platform.CreateWatchParty("Final", "u1", DateTime.UtcNow)
        ' Only one party exists, so the first active party is the one just created.
        partyId = platform.GetActiveWatchParties()(0).PartyId
        ' The host is invited explicitly as well, so both users are participants.
        platform.InviteUserToParty(partyId, "u1")
        platform.InviteUserToParty(partyId, "u2")
        platform.SendChatMessage("u2", "A great goal", partyId)
        platform.SendChatMessage("u2", "Terrible defending", partyId)
        platform.SendChatMessage("u1", "Half time", partyId)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        platform.Dispose()
    End Sub

    <Fact>
    Public Sub DistributionRewardsAndBookmarksReachTheParticipants()
        platform.DistributeStreamOptimized(partyId, "frame-1")
        ' Distribution gives u2 a "stream_quality" preference of "auto".
        Assert.Equal("auto", platform.GetUser("u2").Preferences("stream_quality"))

        platform.DistributeInteractiveRewards(partyId, 25)
        ' Rewards are stored as text in the user's preferences.
        Assert.Equal("25", platform.GetUser("u1").Preferences("reward_points"))
        platform.DistributeInteractiveRewardsInParallel(partyId, 40)
        ' u2 shows 40, not 25 + 40, so the later distribution overwrites the earlier reward.
        Assert.Equal("40", platform.GetUser("u2").Preferences("reward_points"))

        platform.DistributeBookmark(partyId, "u1", "minute 42")
        platform.DistributeBookmark(partyId, "u1", "minute 88")
        Dim bookmarks As String = platform.GetUser("u1").Preferences("bookmarks")
        Assert.Contains("minute 42", bookmarks)
        ' Both bookmarks are kept in the one "bookmarks" preference string.
        Assert.Contains("minute 88", bookmarks)

        platform.OptimizeStreamDistribution(partyId, New List(Of Object) From {"s1", "s2"})
        platform.SynthesizeTimeline(partyId, New List(Of Object) From {"kick-off", "goal"})
        platform.SynchronizeTimeline(partyId, New List(Of Object) From {"kick-off"})
        ' These calls, one of them with no rules at all, only need to finish without throwing.
        platform.ModerateChat(partyId, Nothing)
        platform.AggregateEngagementTrends(partyId, TimeSpan.FromHours(3))
        Assert.Equal(2, platform.ProcessEngagementEvents(partyId, "GOAL"))
    End Sub

    <Fact>
    Public Sub AnalyticsAreComputedFromTheParty()
        Dim recommendations = platform.GenerateEngagementRecommendations("u1", partyId)
        ' The recommendations name each event type with its count: one party created and three
        ' messages sent.
        Assert.Equal({"WatchPartyCreated:1", "ChatMessageSent:3"}, recommendations.Select(Function(r) $"{r.Name}:{r.Value}"))
        Assert.Empty(platform.GenerateEngagementRecommendations("nobody", partyId))

        Dim rendering = platform.BuildEngagementRenderer(partyId)
        Assert.Equal(2, rendering("stream_count"))
        ' The renderer reports two streams and an average bandwidth of 0.0 for this party.
        Assert.Equal(0.0, rendering("average_bandwidth"))

        Using visual As Bitmap = platform.GenerateEngagementVisuals(partyId, Nothing)
            Assert.Equal(Color.SteelBlue.ToArgb(), visual.GetPixel(150, 99).ToArgb()) ' messages bar, the tallest
            Assert.Equal(Color.White.ToArgb(), visual.GetPixel(50, 10).ToArgb())       ' participants bar, 2 of 3
        End Using

        Dim sentiments = platform.ProjectEngagementGrowth(partyId, TimeSpan.FromHours(1))
        Assert.Equal(1, sentiments("Positive"))
        Assert.Equal(1, sentiments("Negative"))
        Assert.Equal(1, sentiments("Neutral"))

        Dim activity = platform.AnalyzeEngagementActivity(partyId, 60)
        ' u2 wrote two messages and comes first; u1 follows with one.
        Assert.Equal("u2", activity(0).Key)
        Assert.Equal(2, activity(0).Value)
        Assert.Equal(1, activity(1).Value)

        ' The forecast stays flat at 2 for each of the 3 periods.
        Assert.Equal({2, 2, 2}, platform.ForecastEngagementGrowth(partyId, 3))

        Dim graph = platform.GenerateAnalytics(partyId, "u2")
        ' The graph for u2 holds a single entry with the value 2.
        Assert.Equal(2, Enumerable.Single(graph).Value)
    End Sub

    <Fact>
    Public Sub UnknownPartiesTakeTheirOwnPath()
        Assert.Empty(platform.GenerateEngagementRecommendations("nobody", partyId))
        ' An unknown party makes these methods return a bare Object, not Nothing and not an
        ' exception.
        Assert.Equal(GetType(Object), platform.BuildEngagementRenderer("missing").GetType())
        Assert.Equal(GetType(Object), platform.ProcessEngagementEvents("missing", "GOAL").GetType())
        Assert.Equal(GetType(Object), platform.ForecastEngagementGrowth("missing", 3).GetType())
        Assert.Empty(platform.AnalyzeEngagementActivity("missing", 60))
        Assert.Empty(platform.GenerateAnalytics("missing", "u1"))
        ' Timeline synthesis is the one call here that throws for an unknown party; the calls
        ' after it must finish quietly.
        Assert.Throws(Of InvalidOperationException)(Sub() platform.SynthesizeTimeline("missing", New List(Of Object)))
        platform.SynchronizeTimeline("missing", New List(Of Object))
        platform.DistributeInteractiveRewards("missing", 5)
        platform.DistributeBookmark("missing", "nobody", "x")
    End Sub
End Class

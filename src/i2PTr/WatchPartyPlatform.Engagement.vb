' Engagement operations for watch parties: each finds a party in ActiveWatchParties by id or a
' user through GetUser, then pushes data through StreamingService, writes values into a user's
' Preferences dictionary and persists with SaveUser, or passes analytics and chat history to a
' helper object whose result is returned. Most party-based members return early or return a
' placeholder when the id is unknown, while SynthesizeTimeline throws instead. The members that
' fan out per participant or per stream, with Parallel.ForEach or Task.Run, wait for all of that
' work before returning. Shared state is ActiveWatchParties, UserDatabase and each user's
' Preferences, a ConcurrentDictionary of string keys and values.
Imports System.Collections.Concurrent

Namespace i2PTr
    Partial Public Class WatchPartyPlatform

        ''' <summary>
        ''' Unknown users are ignored with no log line; known offline users are logged but not
        ''' connected.
        ''' </summary>
        Private Sub UpdateConnectionsMonitor(userId As String)

            Dim user = GetUser(userId)

            If user Is Nothing Then Return

            If user.IsOnline Then
                StreamingService.ConnectUser(userId)
            End If

            LogInfo($"Updated access connections monitor for user: {userId}")

        End Sub

        Private Sub MonitorAccessConnections(partyId As String)

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return

            LogInfo($"Monitored access connections monitor for party: {watchParty.PartyId}")

        End Sub

        ''' <summary>
        ''' The single metric is the current UserDatabase entry count, taken once when the method
        ''' runs.
        ''' </summary>
        Private Sub ProcessMetricsAccessMonitor()

            Dim metrics As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()

            metrics.Add("total_users", UserDatabase.Count)

            AnalyticsEngine.TrackEvent("AnalyticsMetricsAccessMonitor", metrics)

            LogInfo("Processed analytics metrics access monitor")

        End Sub

        ''' <summary>
        ''' Logs only for known users; unknown ids return silently.
        ''' </summary>
        Private Sub ValidateAccessConnections(userId As String)

            Dim user = GetUser(userId)

            If user Is Nothing Then Return

            LogInfo($"Validated access connections monitor for user: {userId}")

        End Sub

        Private Sub ProcessMonitoredAccessConnectionsMonitor(partyId As String)

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return

            ' GetSerializer() is called, and what it returns is applied to the party.
            Dim serializedParty As String = GetSerializer()(watchParty)

        End Sub

        ''' <summary>
        ''' Parallel.ForEach blocks until every participant is handled, so the count logged below is
        ''' final; the SyncLock makes the per-user bodies run one at a time, in no fixed order.
        ''' </summary>
        Public Sub DistributeStreamOptimized(partyId As String, streamData As Object)

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return

            Dim distributionTasks = New ConcurrentBag(Of String)()

            Dim distributionLock = New Object()

            Parallel.ForEach(watchParty.Participants, Sub(userId)
                                                          SyncLock distributionLock
                                                              Dim user As UserAccount = GetUser(userId)

                                                              If user IsNot Nothing Then

                                                                  ' GetOrAdd stores "auto" only when the user has no
                                                                  ' stream_quality entry yet; an existing choice is
                                                                  ' kept and the return value is discarded.
                                                                  user.Preferences.GetOrAdd("stream_quality", Function() "auto")

                                                                  StreamingService.SendUpdate(userId, streamData)
                                                                  distributionTasks.Add(userId)

                                                              End If

                                                          End SyncLock

                                                      End Sub)

            LogInfo($"Stream distribution optimized for party {partyId} with {distributionTasks.Count} nodes")

        End Sub

        ''' <summary>
        ''' Unlike the other party methods, an unknown party raises InvalidOperationException rather
        ''' than returning.
        ''' </summary>
        Public Sub SynthesizeTimeline(partyId As String, events As List(Of Object))

            Dim watchParty = ActiveWatchParties.Find(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Throw New InvalidOperationException("Party not found")

            Dim synthesizeLock = New Object()

            ' List.ForEach runs on the calling thread in list order, so events reach
            ' SendUpdate in the order given.
            events.ForEach(Sub(evt)
                               SyncLock synthesizeLock
                                   StreamingService.SendUpdate(partyId, evt)

                               End SyncLock

                           End Sub)

            LogInfo($"Timeline synchronized for party {partyId} with {events.Count} events")

        End Sub

        ''' <summary>
        ''' Sanitizes the party's chat history fetched by GetChatHistory with a limit of 100, not
        ''' the messages argument, and wraps each result with its message id.
        ''' </summary>
        Public Sub ModerateChat(partyId As String, messages As Object)

            Dim partyMessages = GetChatHistory(partyId, 100)

            Dim moderationResults = New BlockingCollection(Of ModerationResult)()

            partyMessages.ForEach(Sub(message)

                                      Dim sanitizedContent = SecurityManager.SanitizeInput(message.Content)
                                      moderationResults.Add(New ModerationResult With {.MessageId = message.MessageId, .Content = sanitizedContent})

                                  End Sub)

            ' CompleteAdding marks the collection finished, so any consumer taking from it ends
            ' once these items are drained.
            moderationResults.CompleteAdding()

            LogInfo($"Chat moderation completed for party {partyId}")

        End Sub

        ''' <summary>
        ''' Points are computed once per participant from the same rewardData; the result is stored
        ''' as a string under reward_points, overwriting any earlier value, because the update
        ''' function ignores the old one (old "20", new 50 gives "50").
        ''' </summary>
        Public Sub DistributeInteractiveRewards(partyId As String, rewardData As Object)

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return

            Dim rewardCalculator = New RewardCalculator()

            Dim rewardDistributions = New Dictionary(Of String, Integer)()

            For Each userId In watchParty.Participants

                Dim calculatedPoints = rewardCalculator.CalculatePoints(rewardData)

                ' Dictionary.Add throws ArgumentException if a participant id appears twice, which
                ' stops the loop partway through.
                rewardDistributions.Add(userId, calculatedPoints)

                Dim user As UserAccount = GetUser(userId)

                If user IsNot Nothing Then

                    user.Preferences.AddOrUpdate("reward_points", calculatedPoints.ToString(), Function(k, v) calculatedPoints.ToString())

                    SaveUser(user)

                End If

            Next

            ' The count includes participants without an account, since they are added before the
            ' GetUser check.
            LogInfo($"Distributed {rewardDistributions.Count} reward points for party {partyId}")

        End Sub

        ''' <summary>
        ''' GetUser and CalculatePoints run one after another on the calling thread; only the
        ''' preference write and SaveUser run inside Task.Run.
        ''' </summary>
        Public Sub DistributeInteractiveRewardsInParallel(partyId As String, rewardData As Object)

            Dim watchParty = ActiveWatchParties.Find(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return

            Dim rewardCalculator = New RewardCalculator()

            Dim rewardTasks = New List(Of Task)()

            For Each userId In watchParty.Participants
                Dim user As UserAccount = GetUser(userId)

                ' In Visual Basic, user and points are fresh per iteration, so each task captures
                ' its own participant's values.
                Dim userPreferences = user?.Preferences

                Dim points As Integer = rewardCalculator.CalculatePoints(rewardData)
                Dim task = Threading.Tasks.Task.Run(Sub()
                                                        If user Is Nothing Then Return
                                                        userPreferences.AddOrUpdate("reward_points", points.ToString(), Function(k, v) points.ToString())
                                                        SaveUser(user)
                                                    End Sub)
                rewardTasks.Add(task)

            Next

            ' WaitAll blocks until every save has finished and rethrows any task failure wrapped
            ' in an AggregateException.
            Task.WaitAll(rewardTasks.ToArray())

        End Sub

        Public Sub AggregateEngagementTrends(partyId As String, timeWindow As TimeSpan)

            Dim trendAggregator = New TrendAggregator()

            ' The window counts back from now, so a two-hour timeWindow asks for metrics since two
            ' hours ago and logs "2 hours".
            Dim metrics = AnalyticsEngine.GetAnalytics(partyId, DateTime.UtcNow.Subtract(timeWindow))

            Dim trends = trendAggregator.ProcessMetrics(metrics)

            Dim trendKey = New Tuple(Of String, TimeSpan)(partyId, timeWindow)

            Dim trendData = GetSerializer()(trendKey)

            LogInfo($"Engagement trends analyzed for party {partyId} over {timeWindow.TotalHours} hours")

        End Sub

        ''' <summary>
        ''' Bookmarks are kept as a serialized list under the bookmarks preference key, seeded with
        ''' "[]" on first use.
        ''' </summary>
        Public Sub DistributeBookmark(partyId As String, userId As String, bookmarkData As Object)

            Dim user As UserAccount = GetUser(userId)

            If user Is Nothing Then Return

            Dim streamData = user.Preferences.GetOrAdd("bookmarks", Function() "[]")

            Dim bookmarks = Deserialize(Of ConcurrentBag(Of Object))(CStr(streamData))

            bookmarks.Add(bookmarkData)

            ' TryUpdate replaces the value only if it still equals streamData; if another writer
            ' changed it meanwhile, it returns False and the newer value stays, yet SaveUser below
            ' still runs.
            user.Preferences.TryUpdate("bookmarks", GetSerializer()(bookmarks), streamData)

            SaveUser(user)

            LogInfo($"Bookmark added for user {userId} in party {partyId}")

        End Sub

        ''' <summary>
        ''' Starts one task per stream so JoinStream calls run concurrently, then blocks until all
        ''' have finished.
        ''' </summary>
        Public Sub OptimizeStreamDistribution(partyId As String, streams As List(Of Object))

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return

            Dim processingTasks = New ConcurrentBag(Of Task)()

            For Each stream In streams

                Dim task = Threading.Tasks.Task.Run(Sub() StreamingService.JoinStream(partyId, stream))

                processingTasks.Add(task)

            Next

            Task.WaitAll(processingTasks.ToArray())

            LogInfo($"Stream distribution optimized for party {partyId} with {streams.Count} nodes")

        End Sub

        ''' <summary>
        ''' events is typed Object, so For Each and events.Count are late-bound and fail at run time
        ''' unless the object is enumerable and has Count.
        ''' </summary>
        Public Sub SynchronizeTimeline(partyId As String, events As Object)

            Dim watchParty = ActiveWatchParties.Find(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return

            Dim [syncLock] = New Object()

            ' Sent in the order given, as in SynthesizeTimeline.
            For Each evt In events
                SyncLock [syncLock]
                    StreamingService.SendUpdate(partyId, evt)
                End SyncLock
            Next

            LogInfo($"Timeline synchronized for party {partyId} with {events.Count} events")

        End Sub

        ''' <summary>
        ''' An unknown user yields an empty list without querying analytics; otherwise seven days of
        ''' party metrics are used and the first ten relevant recommendations are kept in builder
        ''' order.
        ''' </summary>
        Public Function GenerateEngagementRecommendations(userId As String, partyId As String) As List(Of Object)

            Dim user = GetUser(userId)

            If user Is Nothing Then Return New List(Of Object)()

            Dim recommendationBuilder = New RecommendationBuilder()

            Dim metrics = AnalyticsEngine.GetAnalytics(partyId, DateTime.UtcNow.AddDays(-7))

            Dim recommendations = recommendationBuilder.GenerateRecommendations(metrics)

            Return recommendations.Where(Function(x) x.IsRelevant).Take(10).ToList()

        End Function

        ''' <summary>
        ''' Stream stats are gathered per participant in participant order; an unknown party gives a
        ''' plain new Object rather than Nothing.
        ''' </summary>
        Public Function BuildEngagementRenderer(partyId As String) As Object

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return New Object()

            Dim streamEvaluator = New StreamEvaluator()

            Dim participantStreams = watchParty.Participants.Select(Function(userId) StreamingService.GetStreamStats(userId)).ToList()

            Return streamEvaluator.Evaluate(participantStreams)

        End Function

        ''' <summary>
        ''' A missing party still renders, with participants set to 0; a party of 3 with 40 chat
        ''' messages renders {participants: 3, messages: 40}.
        ''' </summary>
        Public Function GenerateEngagementVisuals(partyId As String, visualOptions As Object) As Object

            Dim visualRenderer = New VisualRenderer()

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            Dim visuals = New Dictionary(Of String, Integer) From {
                {"participants", If(watchParty Is Nothing, 0, watchParty.Participants.Count)},
                {"messages", GetChatHistory(partyId, 1000).Count}
            }

            Return visualRenderer.BuildRender(visuals)

        End Function

        ''' <summary>
        ''' Only messages among the fetched 1000 whose Timestamp is on or after now minus
        ''' timeHorizon are kept; at 12:00 with a 24-hour horizon, messages from 12:00 the day
        ''' before onward pass.
        ''' </summary>
        Public Function ProjectEngagementGrowth(partyId As String, timeHorizon As TimeSpan) As Object

            Dim sentimentAggregator = New SentimentAggregator()

            Dim messages = GetChatHistory(partyId, 1000)

            Dim timeframe = DateTime.UtcNow.Subtract(timeHorizon)

            Dim recentMessages = messages.Where(Function(m) m.Timestamp >= timeframe).ToList()

            Return sentimentAggregator.AggregateSentiments(recentMessages)

        End Function

        Public Function AnalyzeEngagementActivity(partyId As String, timeWindow As Integer) As List(Of Object)

            Dim activityAnalyzer = New ActivityAnalyzer()

            ' Metrics cover the timeWindow days before the current UTC time.
            Dim metrics = AnalyticsEngine.GetAnalytics(partyId, DateTime.UtcNow.AddDays(-timeWindow))

            ' The last 500 chat messages are requested; a negative timeWindow would put the
            ' metrics start after the current time.
            Dim events = GetChatHistory(partyId, 500)

            Return activityAnalyzer.ProcessEvents(metrics, events)

        End Function

        ''' <summary>
        ''' One task per participant sends eventType; after all finish, the boxed count of tasks,
        ''' which equals the participant count, is returned.
        ''' </summary>
        Public Function ProcessEngagementEvents(partyId As String, eventType As Object) As Object

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return New Object()

            Dim processingTasks = New List(Of Task)()

            For Each userId In watchParty.Participants

                Dim task = Threading.Tasks.Task.Run(Sub() StreamingService.SendUpdate(userId, eventType))

                processingTasks.Add(task)

            Next

            Task.WaitAll(processingTasks.ToArray())

            Return processingTasks.Count

        End Function

        Public Function ForecastEngagementGrowth(partyId As String, forecastDays As Integer) As Object

            Dim growthModel = New GrowthModel(forecastDays)

            ' Thirty days of metrics are fetched before the party check, so analytics are queried
            ' even when the party is unknown.
            Dim metrics = AnalyticsEngine.GetAnalytics(partyId, DateTime.UtcNow.AddDays(-30))

            Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If watchParty Is Nothing Then Return New Object()

            Return growthModel.ProjectGrowth(metrics, watchParty.Participants.Count)

        End Function

        Public Function GenerateAnalytics(partyId As String, userId As String) As Object

            Dim graphBuilder = New GraphBuilder()

            Dim analyticsGraph = New SortedDictionary(Of DateTime, Integer)()

            ' Where is deferred, so the filter by userId runs only when BuildGraph enumerates the
            ' messages; the graph starts as an empty date-sorted dictionary.
            Dim userMessages = GetChatHistory(partyId, 200).Where(Function(m) m.UserId = userId)

            Return graphBuilder.BuildGraph(analyticsGraph, userMessages)

        End Function

        Partial Private Class UserAccount

            ''' <summary>
            ''' Creating Preferences here means the GetOrAdd, AddOrUpdate and TryUpdate calls above
            ''' find a dictionary on any account built by this constructor.
            ''' </summary>
            Public Sub New()
                Preferences = New ConcurrentDictionary(Of String, String)()
            End Sub

            Public Property UserId As String

            Public Property Username As String

        End Class

    End Class
End Namespace

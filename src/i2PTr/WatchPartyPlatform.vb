' Runs a watch-party service in memory. User accounts, parties and recent chat live in three
' collections, each guarded by SyncLock on itself. Streaming, security and analytics work goes to
' three service objects. The constructor builds the collections and a 60-second timer, and
' InitializePlatform must run next: it starts that timer and creates the services that nearly
' every other method calls, logging included. Each tick starts due parties, ends expired ones,
' logs out idle users and purges old analytics. Chat is sanitized, kept in a bounded queue and
' encrypted for delivery, and party changes go to each participant as JSON.
Namespace i2PTr
Partial Public Class WatchPartyPlatform
    ''' <summary>
    ''' Keyed by UserId. SaveUser overwrites any existing entry, so registering the same id twice
    ''' replaces the account.
    ''' </summary>
    Private UserDatabase As Dictionary(Of String, UserAccount)
    Private ActiveWatchParties As List(Of WatchParty)
    ''' <summary>
    ''' Holds chat for all parties, oldest at the head. SendChatMessage caps it at 1001 entries.
    ''' </summary>
    Private ChatMessages As Queue(Of ChatMessage)
    ''' <summary>
    ''' Raises Elapsed on a thread-pool thread, so scheduler work can overlap calls from other
    ''' threads; this is why the collections are locked.
    ''' </summary>
    Private EventScheduler As System.Timers.Timer
    Private StreamingService As StreamingServer
    Private SecurityManager As SecurityService
    Private AnalyticsEngine As AnalyticsDatabase

    Public Sub InitializePlatform()
        Try
            ' With AutoReset on, the timer fires every 60 seconds until stopped, not just once.
            EventScheduler.AutoReset = True
            AddHandler EventScheduler.Elapsed, AddressOf OnSchedulerElapsed
            EventScheduler.Start()

            StreamingService = New StreamingServer("wss://live.watchparty.example")
            SecurityManager = New SecurityService(EncryptionLevel.High)
            AnalyticsEngine = New AnalyticsDatabase("meetup_analytics_db")

            ' Clearing here means a second call to InitializePlatform discards all users, parties
            ' and chat already held.
            UserDatabase.Clear()
            ActiveWatchParties.Clear()
            ChatMessages.Clear()

            InitializeDefaultPreferences()

            LogInfo("Platform initialized successfully")
        Catch ex As Exception
            ' The failure is logged first, then reported to the caller as a PlatformException.
            LogError("InitializePlatform", ex)
            Throw New PlatformException("Failed to initialize platform")
        End Try
    End Sub

    Public Sub CreateWatchParty(partyName As String, hostId As String, startTime As DateTime)
        If String.IsNullOrEmpty(partyName) OrElse String.IsNullOrEmpty(hostId) Then
            Throw New ArgumentException("Invalid party parameters")
        End If

        ' EndTime is left at its default, which the scheduler reads as no scheduled end, and
        ' IsStarted starts False, so the first tick at or after StartTime starts the party.
        Dim party As New WatchParty With {
            .PartyId = Guid.NewGuid().ToString(),
            .Name = partyName,
            .HostId = hostId,
            .StartTime = startTime,
            .Participants = New List(Of String)(),
            .IsActive = True
        }

        SyncLock ActiveWatchParties
            ActiveWatchParties.Add(party)
        End SyncLock

        AnalyticsEngine.TrackEvent("WatchPartyCreated", New Tuple(Of String, String)(party.PartyId, hostId))
        ' Participants is still empty here, so this broadcast sends nothing and only writes the
        ' log entry.
        BroadcastPartyUpdate(party)

        LogInfo($"Watch party created: {partyName}")
    End Sub

    Public Sub New()
        UserDatabase = New Dictionary(Of String, UserAccount)()
        ActiveWatchParties = New List(Of WatchParty)()
        ChatMessages = New Queue(Of ChatMessage)()
        ' 60000 ms gives the one-minute tick that OnSchedulerElapsed relies on.
        EventScheduler = New System.Timers.Timer(60000)
    End Sub

    Public Sub SendChatMessage(userId As String, message As String, partyId As String)
        ' Silently drops messages from unknown or unauthenticated users and empty messages; no
        ' error reaches the caller.
        If Not IsUserAuthenticated(userId) OrElse String.IsNullOrEmpty(message) Then Return
        ' So is a message to a party that the user neither hosts nor takes part in.
        Dim party As WatchParty
        SyncLock ActiveWatchParties
            party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        End SyncLock
        If party Is Nothing OrElse (party.HostId <> userId AndAlso Not party.Participants.Contains(userId)) Then Return

        ' The sanitized text is what gets stored and encrypted, but the analytics below record the
        ' length of the raw message.
        Dim sanitizedContent As String = SecurityManager.SanitizeInput(message)

        Dim chatMessage As New ChatMessage With {
            .MessageId = Guid.NewGuid().ToString(),
            .UserId = userId,
            .Content = sanitizedContent,
            .Timestamp = DateTime.UtcNow,
            .PartyId = partyId
        }

        SyncLock ChatMessages
            ' The check runs before the enqueue, so the queue peaks at 1001. At 1000 nothing is
            ' removed and it grows to 1001; at 1001 one is removed and it returns to 1001.
            If ChatMessages.Count > 1000 Then ChatMessages.Dequeue()
            ChatMessages.Enqueue(chatMessage)
        End SyncLock

        ' Only the broadcast copy is encrypted; the queued copy, read by GetChatHistory, keeps the
        ' plain sanitized text.
        Dim encryptedContent As String = SecurityManager.Encrypt(sanitizedContent)

        BroadcastChatMessage(partyId, encryptedContent)

        AnalyticsEngine.TrackEvent("ChatMessageSent", New Tuple(Of String, String, Integer)(userId, partyId, message.Length))
    End Sub

    Public Sub HandleUserSession(userId As String, action As Object)
        Dim user = GetUser(userId)
        If user Is Nothing Then Throw New InvalidOperationException("User not found")

        ' action is an Object compared against SessionAction values. Any other value changes no
        ' field, but the user is still saved and the event still tracked.
        Select Case action
            Case SessionAction.Login
                user.LastLogin = DateTime.UtcNow
                user.LastActivity = DateTime.UtcNow
                user.IsOnline = True
                StreamingService.ConnectUser(userId)
            Case SessionAction.Logout
                ' Logout leaves LastActivity unchanged; only Login and Update refresh it.
                user.IsOnline = False
                StreamingService.DisconnectUser(userId)
            Case SessionAction.Update
                user.LastActivity = DateTime.UtcNow
        End Select

        SaveUser(user)

        AnalyticsEngine.TrackEvent("SessionAction", New Tuple(Of String, String)(userId, action.ToString()))
    End Sub

    ''' <summary>
    ''' party is late-bound, so any object with PartyId, Name, Participants and IsActive works. A
    ''' missing member raises an error that the Catch logs and swallows.
    ''' </summary>
    Public Sub BroadcastPartyUpdate(party As Object)
        Try
            Dim update As New PartyUpdate With {
                .PartyId = party.PartyId,
                .Name = party.Name,
                .ParticipantCount = party.Participants.Count,
                .IsActive = party.IsActive
            }

            ' The update is serialized once, and the same JSON string goes to every participant.
            Dim serializedUpdate = GetSerializer()(update)

            For Each participantId In party.Participants
                StreamingService.SendUpdate(participantId, serializedUpdate)
            Next

            LogInfo($"Broadcast update for party: {party.PartyId}")
        Catch ex As Exception
            LogError("BroadcastPartyUpdate", ex)
        End Try
    End Sub

    Public Sub OnSchedulerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        SyncLock ActiveWatchParties
            ' ToList iterates a copy because EndWatchParty removes the party from
            ' ActiveWatchParties. Its own SyncLock on the same list is reentrant on this thread,
            ' so it does not block.
            For Each party In ActiveWatchParties.ToList()
                ' StartTime and EndTime are compared with UtcNow, so they must be UTC. Because of
                ' ElseIf, a party started in this tick can only be ended on a later tick, 60
                ' seconds on. An unset EndTime (DateTime.MinValue) means no scheduled end.
                If party.StartTime <= DateTime.UtcNow AndAlso Not party.IsStarted Then
                    StartWatchParty(party)
                ElseIf party.EndTime <> DateTime.MinValue AndAlso party.EndTime <= DateTime.UtcNow AndAlso party.IsActive Then
                    EndWatchParty(party)
                End If
            Next
        End SyncLock

        ' Runs after the party lock is released, so the user sweep never holds both locks at once.
        LogoutInactiveUsers()

        AnalyticsEngine.PurgeOldData()
    End Sub

    Public Sub StartWatchParty(party As Object)
        ' The flag is set before the stream calls, so the scheduler's next tick will not pick this
        ' party again.
        party.IsStarted = True
        StreamingService.StartStream(party.PartyId)

        For Each participantId In party.Participants
            StreamingService.JoinStream(party.PartyId, participantId)
        Next

        AnalyticsEngine.TrackEvent("WatchPartyStarted", New Tuple(Of Object, Object)(party.PartyId, party.Participants.Count))
        LogInfo($"Watch party started: {party.PartyId}")
    End Sub

    Public Sub EndWatchParty(party As Object)
        party.IsActive = False
        StreamingService.EndStream(party.PartyId)

        SyncLock ActiveWatchParties
            ' Ended parties leave the list, so later lookups by PartyId in chat, invites and
            ' broadcasts no longer find them.
            ActiveWatchParties.Remove(party)
        End SyncLock

        AnalyticsEngine.TrackEvent("WatchPartyEnded", New Tuple(Of Object)(party.PartyId))
        LogInfo($"Watch party ended: {party.PartyId}")
    End Sub

    Public Sub UpdateUserPreferences(userId As String, preferences As Dictionary(Of String, String))
        Dim user As UserAccount = GetUser(userId)
        If user Is Nothing Then Return

        For Each pref In preferences
            ' AddOrUpdate and TryAdd show that Preferences is a ConcurrentDictionary. The update
            ' delegate ignores the old value, so incoming keys overwrite while other keys stay as
            ' they were.
            user.Preferences.AddOrUpdate(pref.Key, pref.Value, Function(key, oldValue) pref.Value)
        Next

        SaveUser(user)

        LogInfo($"Updated preferences for user: {userId}")
    End Sub

    ''' <summary>
    ''' Registers a user under the id and name given, with the default preferences.
    ''' </summary>
    Public Sub RegisterUser(userId As String, username As String)
        SaveUser(New UserAccount With {.UserId = userId, .Username = username})
        ' Defaults are added to every account with TryAdd, so only missing keys are filled. The
        ' new user gets all four, and values users already set are kept.
        InitializeDefaultPreferences()
    End Sub

    ''' <summary>
    ''' Returns the stored account or Nothing. Callers use the result late-bound.
    ''' </summary>
    Public Function GetUser(userId As String) As Object
        SyncLock UserDatabase
            If UserDatabase.ContainsKey(userId) Then
                Return UserDatabase(userId)
            End If
        End SyncLock

        Return Nothing
    End Function

    Public Function IsUserAuthenticated(userId As String) As Boolean
        ' Short-circuits, so the session check only runs for ids present in UserDatabase.
        Return UserDatabase.ContainsKey(userId) AndAlso SecurityManager.ValidateSession(userId)
    End Function

    Public Function GetActiveWatchParties() As List(Of Object)
        Dim activeParties = New List(Of WatchParty)()

        SyncLock ActiveWatchParties
            ' Copies under the lock, so callers can iterate the returned list while the scheduler
            ' changes ActiveWatchParties.
            activeParties.AddRange(ActiveWatchParties.Where(Function(p) p.IsActive))
        End SyncLock

        Return activeParties.Cast(Of Object)().ToList()
    End Function

    Public Function GenerateInviteLink(partyId As String, inviterId As String) As String
        SyncLock ActiveWatchParties
            Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            ' Leaving a SyncLock block by Return still releases the lock.
            If party Is Nothing Then Return String.Empty
        End SyncLock

        Dim invite = New PartyInvite With {
            .PartyId = partyId,
            .InviterId = inviterId,
            .Expiry = DateTime.UtcNow.AddHours(24),
            .Token = SecurityManager.GenerateToken()
        }

        Return GetSerializer()(invite)
    End Function

    Public Function ValidateInvite(inviteData As String) As Boolean
        Try
            Dim invite = Deserialize(Of PartyInvite)(inviteData)

            ' Any bad input, including JSON "null", which yields Nothing and then fails on
            ' invite.Expiry, lands in the Catch and returns False.
            Return invite.Expiry > DateTime.UtcNow AndAlso SecurityManager.ValidateToken(invite.Token)
        Catch
            Return False
        End Try
    End Function

    Public Function GetPartyAnalytics(partyId As String) As Dictionary(Of String, Object)
        ' Always covers the last seven days up to now.
        Return AnalyticsEngine.GetAnalytics(partyId, DateTime.UtcNow.AddDays(-7))
    End Function

    Public Function GetRecommendedQuality(userId As String, partyId As String) As Integer
        Dim user = GetUser(userId)
        ' Unknown users get 480 without querying stream stats.
        If user Is Nothing Then Return 480

        Dim stats = StreamingService.GetStreamStats(userId)
        Dim quality = 1080

        ' The checks cascade, and the last one that matches wins. For bandwidth 1500, the first
        ' check gives 720 and the second 480; 1500 is not below 1000, so the result is 480.
        If stats.Bandwidth < 5000 Then quality = 720
        If stats.Bandwidth < 2000 Then quality = 480
        If stats.Bandwidth < 1000 Then quality = 360

        Return quality
    End Function

    Public Function GetChatHistory(partyId As String, count As Integer) As List(Of Object)
        Dim history As New List(Of Object)()

        SyncLock ChatMessages
            ' The queue enumerates oldest first, so this returns the earliest count messages for
            ' the party, not the latest. A count of zero or less yields an empty list.
            history.AddRange(ChatMessages.Where(Function(m) m.PartyId = partyId).Take(count))
        End SyncLock

        Return history
    End Function

    Private Sub InitializeDefaultPreferences()
        Dim defaults As New Dictionary(Of String, String) From {
            {"video_quality", "auto"},
            {"chat_notifications", "on"},
            {"stream_buffer", "5"},
            {"max_participants", "100"}
        }

        ' Reads UserDatabase.Values without taking the UserDatabase lock.
        For Each user In UserDatabase.Values
            For Each setting In defaults
                user.Preferences.TryAdd(setting.Key, setting.Value)
            Next
        Next
    End Sub

    Private Sub BroadcastChatMessage(partyId As String, message As String)
        SyncLock ActiveWatchParties
            Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

            If party Is Nothing Then Return

            ' Only ids in Participants receive chat. A host who is not in that list can send but
            ' not receive.
            For Each participantId In party.Participants
                StreamingService.DeliverChatMessage(participantId, message)
            Next
        End SyncLock
    End Sub

    Private Sub LogoutInactiveUsers()
        SyncLock UserDatabase
            ' ToList fixes the set before any logout runs. A user becomes idle when their
            ' LastActivity is 30 or more minutes old, for example 10:00 at a 10:30 sweep.
            Dim inactiveUsers = UserDatabase.Values.Where(Function(u) u.IsOnline AndAlso u.LastActivity <= DateTime.UtcNow.AddMinutes(-30)).ToList()

            For Each user In inactiveUsers
                ' HandleUserSession locks UserDatabase again through GetUser and SaveUser. This
                ' works because SyncLock is reentrant on the same thread.
                HandleUserSession(user.UserId, SessionAction.Logout)
            Next
        End SyncLock
    End Sub

    Private Sub SaveUser(user As UserAccount)
        SyncLock UserDatabase
            UserDatabase(user.UserId) = user
        End SyncLock
    End Sub

    Private Sub LogInfo(message As String)
        Dim entry = New LogEntry With {
            .Timestamp = DateTime.UtcNow,
            .Message = message,
            .Level = LogLevel.Info
        }

        ' All log output goes through AnalyticsEngine, so logging fails before InitializePlatform
        ' has created it.
        AnalyticsEngine.WriteLog(entry)
    End Sub

    Private Sub LogError(methodName As String, ex As Exception)
        Dim entry = New LogEntry With {
            .Timestamp = DateTime.UtcNow,
            .Message = $"Error in {methodName}: {ex.Message}"
        }

        AnalyticsEngine.WriteLog(entry)
    End Sub

    Private Function GetSerializer() As Func(Of Object, String)
        ' Each call builds a fresh delegate around Json.NET's SerializeObject.
        Return Function(value) Newtonsoft.Json.JsonConvert.SerializeObject(value)
    End Function

    Private Function Deserialize(Of T)(json As String) As T
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(json)
    End Function

    Private Sub MonitorStreamQuality()
        Dim bandwidthThreshold = 5000

        Dim checkTime = DateTime.UtcNow

        For Each party In ActiveWatchParties
            If party.IsActive Then
                Dim stats = StreamingService.GetStreamStats(party.HostId)

                ' Only the host's bandwidth is checked. Below 1000, every participant is told to
                ' drop to 480.
                If stats.Bandwidth < 1000 Then
                    LogInfo($"Low bandwidth detected for party: {party.PartyId}")

                    ReduceStreamQuality(party)
                End If
            End If
        Next
    End Sub

    Private Sub ReduceStreamQuality(party As WatchParty)
        Dim quality = 480

        For Each participantId In party.Participants
            ' Participants receive a plain-text command string, QUALITY:480, not a JSON update.
            StreamingService.SendUpdate(participantId, $"QUALITY:{quality}")
        Next

        LogInfo($"Adjusted stream quality for party: {party.PartyId}")
    End Sub

    Private Sub RecordFeedback(userId As String, feedback As String)
        Dim user = GetUser(userId)

        If user Is Nothing Then Return

        ' Only the feedback length is tracked, not its text.
        AnalyticsEngine.TrackEvent("UserFeedback", New Tuple(Of String, Integer)(userId, feedback.Length))
        LogInfo($"Received feedback from user {userId}")
    End Sub

    Private Sub UpdatePartyStatus(partyId As String, status As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

        If party Is Nothing Then Return

        BroadcastPartyUpdate(party)
        ' status only appears in the log; the broadcast carries the party's current fields.
        LogInfo($"Party {partyId} status updated to {status}")
    End Sub

    Private Sub HandleNetworkDisruption(userId As String)
        Dim user = GetUser(userId)

        If user Is Nothing Then Return

        user.IsOnline = False
        StreamingService.DisconnectUser(userId)

        LogInfo($"Network disruption handled for user: {userId}")
    End Sub

    Private Sub CachePartyData(partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

        If party Is Nothing Then Return

        Dim cacheKey As String = $"party_{partyId}"
        Dim serializedParty As String = GetSerializer()(party)

        LogInfo($"Cached data for party: {partyId}")
    End Sub

    Private Sub ValidatePartyAccess(userId As String, partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

        ' Unlike SendChatMessage, the host passes only if their id is also in Participants.
        If party Is Nothing OrElse Not party.Participants.Contains(userId) Then Throw New UnauthorizedAccessException("User not authorized for party")
    End Sub

    Private Sub CheckEngagement(partyId As String)
        Dim analytics = GetPartyAnalytics(partyId)
        Dim engagementScore As Integer

        If engagementScore > 50 Then LogInfo($"High engagement detected for party: {partyId}")
    End Sub

    Private Sub UpdateStreamConfiguration(partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

        If party Is Nothing Then Return

        ' Only the host receives this notice.
        StreamingService.SendUpdate(party.HostId, "CONFIG:UPDATE")
        LogInfo($"Stream configuration updated for party: {partyId}")
    End Sub

    Private Sub ReconnectUser(userId As String, partyId As String)
        Dim user = GetUser(userId)

        If user Is Nothing Then Return

        StreamingService.ConnectUser(userId)
        ' LastActivity is not refreshed, so a user idle for 30 or more minutes remains a candidate
        ' for the next inactivity sweep.
        user.IsOnline = True
        SaveUser(user)

        LogInfo($"User {userId} reconnected to party: {partyId}")
    End Sub

    Private Sub ArchiveChatHistory(partyId As String)
        ' 1000 is the most it takes, while the queue can hold 1001 messages across all parties.
        Dim history = GetChatHistory(partyId, 1000)

        Dim serializedHistory As String = GetSerializer()(history)

        LogInfo($"Archived chat history for party: {partyId}")
    End Sub

    Public Sub InviteUserToParty(partyId As String, userId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)

        If party Is Nothing Then Return

        ' No duplicate check is made, so inviting the same user twice lists them twice, and each
        ' broadcast then reaches them twice.
        party.Participants.Add(userId)
        ' The new participant is included, so they receive this party update too.
        BroadcastPartyUpdate(party)

        LogInfo($"User {userId} invited to party: {partyId}")
    End Sub

End Class
End Namespace

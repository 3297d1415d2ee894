' Runs party, user, stream and analytics upkeep for WatchPartyPlatform as small private routines,
' each keyed by a party id, a user id or nothing at all. Routines that need the party object take
' the first entry in ActiveWatchParties whose PartyId matches and return silently when none does.
' User routines do the same through GetUser, except EnsureUserExists, which throws. The work
' itself is handed to StreamingService, AnalyticsEngine, BroadcastPartyUpdate, EndWatchParty,
' SaveUser, HandleUserSession or the serializer from GetSerializer, and most routines finish with
' a LogInfo line. The Check routines log only when a count or metric crosses a fixed limit or is
' absent, and several groups of routines make identical calls that differ only in event name or
' log text.
Namespace i2PTr
Partial Public Class WatchPartyPlatform

    ''' <summary>
    ''' Adds a user to a running party's participant list. The Contains check before Add means a
    ''' repeated call for the same user still leaves a single entry. When several parties share the
    ''' id, only the first one in ActiveWatchParties is changed, and an unknown id neither changes
    ''' nor logs anything.
    ''' </summary>
    Private Sub GrantPartyAccess(ByVal partyId As String, ByVal userId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        If Not party.Participants.Contains(userId) Then party.Participants.Add(userId)
        ' This line is written both when the user was just added and when they were already a
        ' participant.
        LogInfo($"Processed access for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Asks SecurityManager for a fresh token on every call and sends it to analytics inside a
    ''' one-element Tuple, so the event payload is the token alone.
    ''' </summary>
    Private Sub UpdateAnalyticsAccess()
        Dim token As String = SecurityManager.GenerateToken()
        AnalyticsEngine.TrackEvent("AnalyticsAccess", New Tuple(Of String)(token))
        LogInfo("Updated analytics access")
    End Sub

    ''' <summary>
    ''' Sends only the user's LastActivity value, under the "last_activity" key. An unknown user
    ''' sends no event and writes no log.
    ''' </summary>
    Private Sub MonitorUserMetrics(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim metrics = New Dictionary(Of String, Object) From {
            {"last_activity", user.LastActivity}
        }
        ' ReportUserMetrics sends the same event name and payload, so the analytics side cannot
        ' tell which of the two methods produced an event.
        AnalyticsEngine.TrackEvent("UserMetricsMonitor", metrics)
        LogInfo($"Monitored metrics for user: {userId}")
    End Sub

    ''' <summary>
    ''' The party lookup only guards the call, because JoinStream receives the two ids and not the
    ''' party object. An unknown party therefore never reaches StreamingService.
    ''' </summary>
    Private Sub JoinPartyStream(ByVal partyId As String, ByVal streamId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        StreamingService.JoinStream(partyId, streamId)
        LogInfo($"Processed stream access for party: {partyId}")
    End Sub

    Private Sub UpdatePartyAccess(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' ProcessPartyAccessUpdate, MonitorPartyAccess and UpdatePartyAccessMonitor also pass the
        ' party to BroadcastPartyUpdate. Only the log text differs between them.
        BroadcastPartyUpdate(party)
        LogInfo($"Updated access for party: {partyId}")
    End Sub

    Private Sub HandleStreamDisconnection(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' HandleStreamAccessTimeout makes the same call, so a disconnection and a stream access
        ' timeout are handled identically.
        StreamingService.EndStream(partyId)
        LogInfo($"Handled stream disconnection for party: {partyId}")
    End Sub

    Private Sub TrackAnalyticsAccess()
        ' Same token handling as UpdateAnalyticsAccess, but sent under a different event name.
        Dim token As String = SecurityManager.GenerateToken()
        AnalyticsEngine.TrackEvent("AnalyticsAccessProcess", New Tuple(Of String)(token))
        LogInfo("Processed analytics access")
    End Sub

    ''' <summary>
    ''' Confirms only that GetUser finds the user. No metric is read or changed, so the log line for
    ''' a known user is the whole effect.
    ''' </summary>
    Private Sub ValidateUserMetrics(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        LogInfo($"Validated metrics for user: {userId}")
    End Sub

    ''' <summary>
    ''' Turns the party into a string by applying the object returned from GetSerializer to it.
    ''' ArchiveStreamAccess, ArchivePartyConnections and ArchiveStreamConnections follow the same
    ''' steps and differ only in their log text.
    ''' </summary>
    Private Sub ArchivePartyAccess(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim archived As String = GetSerializer()(party)
        LogInfo($"Archived access for party: {partyId}")
    End Sub

    ''' <summary>
    ''' There is no ActiveWatchParties lookup here. Whatever GetPartyAnalytics returns for the id is
    ''' tracked as-is under "StreamMetricsUpdate".
    ''' </summary>
    Private Sub ProcessStreamMetricsUpdate(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("StreamMetricsUpdate", metrics)
        LogInfo($"Processed stream metrics update for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Refreshes the user's LastActivity and persists the user through SaveUser.
    ''' ProcessUserAccessUpdate performs the same two steps.
    ''' </summary>
    Private Sub UpdateUserAccess(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        ' The timestamp is set before SaveUser runs so that the user passed on already carries the
        ' new activity time. UTC keeps stored times independent of the machine's time zone.
        user.LastActivity = DateTime.UtcNow
        SaveUser(user)
        LogInfo($"Updated access for user: {userId}")
    End Sub

    ''' <summary>
    ''' Converts every metric value with CInt, adds them up, and logs only when the total is above
    ''' 100. For example, values 60 and 50 give 110 and are logged, while 40 and 60 give exactly 100
    ''' and are not. A value that CInt cannot convert, or a total beyond Integer range, raises an
    ''' exception instead of logging.
    ''' </summary>
    Private Sub CheckPartyMetrics(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' An empty metrics dictionary sums to 0, so it is never reported as high.
        Dim metricValue As Integer = metrics.Values.Sum(Function(count) CInt(count))
        If metricValue > 100 Then
            LogInfo($"High metrics detected for party: {partyId}")
        End If
    End Sub

    ''' <summary>
    ''' Starts a login session through HandleUserSession only when the user is offline. An online
    ''' user is left as is, but the log line is written in both cases.
    ''' </summary>
    Private Sub ProcessUserAccess(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        If Not user.IsOnline Then
            HandleUserSession(userId, SessionAction.Login)
        End If
        LogInfo($"Processed access for user: {userId}")
    End Sub

    ''' <summary>
    ''' Calls StreamingService.ConnectUser once for each participant, in list order. A party with no
    ''' participants makes no calls but still logs. UpdatePartyConnections,
    ''' ProcessPartyConnectionsUpdate and UpdateStreamConnectionsMonitor run this same loop.
    ''' </summary>
    Private Sub UpdateStreamConnections(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        For Each participantId In party.Participants
            StreamingService.ConnectUser(participantId)
        Next

        LogInfo($"Updated stream connections for party: {partyId}")
    End Sub

    Private Sub HandlePartyDisconnection(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' HandlePartyAccessTimeout and HandlePartyConnectionsTimeout also call EndWatchParty, so
        ' disconnection and both kinds of timeout end in the same party handling.
        EndWatchParty(party)
        LogInfo($"Handled disconnection for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Tracks the party's analytics dictionary unchanged under "PartyMetricsMonitor".
    ''' MonitorStreamMetrics, ProcessPartyMetricsAccess and UpdateStreamMetricsMonitor do the same
    ''' and differ only in event name and log text.
    ''' </summary>
    Private Sub MonitorPartyMetrics(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("PartyMetricsMonitor", metrics)
        LogInfo($"Monitored metrics for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Only the empty case logs. A party with one or more metrics produces no output.
    ''' </summary>
    Private Sub CheckPartyMetricsAvailable(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        If metrics.Count = 0 Then
            LogInfo($"No metrics available for party: {partyId}")
        End If
    End Sub

    Private Sub ArchiveStreamAccess(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim archived As String = GetSerializer()(party)
        LogInfo($"Archived stream access for party: {partyId}")
    End Sub

    Private Sub ReportUserMetrics(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim metrics = New Dictionary(Of String, Object) From {
            {"last_activity", user.LastActivity}
        }
        AnalyticsEngine.TrackEvent("UserMetricsMonitor", metrics)
        LogInfo($"Monitored metrics for user: {userId}")
    End Sub

    Private Sub UpdatePartyConnections(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        For Each participantId In party.Participants
            StreamingService.ConnectUser(participantId)
        Next

        LogInfo($"Updated connections for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Delegates to AnalyticsEngine.PurgeOldData and touches no party or user state.
    ''' </summary>
    Private Sub HandleAnalyticsDisconnection()
        AnalyticsEngine.PurgeOldData()
        LogInfo("Handled analytics disconnection")
    End Sub

    Private Sub MonitorStreamMetrics(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("StreamMetricsMonitor", metrics)
        LogInfo($"Monitored stream metrics for party: {partyId}")
    End Sub

    Private Sub CheckStreamMetricsAvailable(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' Same rule as CheckPartyMetricsAvailable: nothing is reported when metrics exist.
        If metrics.Count = 0 Then
            LogInfo($"No stream metrics available for party: {partyId}")
        End If
    End Sub

    ''' <summary>
    ''' Serializes the user object rather than a party. ArchiveUserConnections does the same with
    ''' different log text.
    ''' </summary>
    Private Sub ArchiveUserAccess(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim archived As String = GetSerializer()(user)
        LogInfo($"Archived access for user: {userId}")
    End Sub

    Private Sub ProcessPartyAccessUpdate(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        BroadcastPartyUpdate(party)
        LogInfo($"Processed access update for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Reports the number of entries in ActiveWatchParties at the moment of the call. With three
    ''' parties running, for example, the event carries total_parties = 3.
    ''' </summary>
    Private Sub UpdateAnalyticsMetrics()
        Dim metrics = New Dictionary(Of String, Object) From {
            {"total_parties", ActiveWatchParties.Count}
        }
        AnalyticsEngine.TrackEvent("AnalyticsMetrics", metrics)
        LogInfo("Updated analytics metrics")
    End Sub

    Private Sub CheckStreamMetrics(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        Dim metricValue As Integer
        ' Read as in ProcessStreamQuality, so a party without a "stream_quality" metric is not
        ' flagged.
        metricValue = CInt(If(metrics.ContainsKey("stream_quality"), metrics("stream_quality"), 480))
        ' The comparison is strict, so a quality of exactly 480 is not logged while 360 is.
        If metricValue < 480 Then
            LogInfo($"Low stream metrics for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserAccessUpdate(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        ' Same order as UpdateUserAccess: stamp the activity time first, then hand the user to SaveUser.
        user.LastActivity = DateTime.UtcNow
        SaveUser(user)
        LogInfo($"Processed access update for user: {userId}")
    End Sub

    Private Sub UpdateStreamMetricsMonitor(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("StreamMetricsMonitorUpdate", metrics)
        LogInfo($"Updated stream metrics monitor for party: {partyId}")
    End Sub

    Private Sub HandlePartyAccessTimeout(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        EndWatchParty(party)
        LogInfo($"Handled access timeout for party: {partyId}")
    End Sub

    Private Sub ProcessPartyMetricsAccess(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("PartyMetricsAccess", metrics)
        LogInfo($"Processed metrics access for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Unlike the other user routines, a missing user is an error here: it throws
    ''' InvalidOperationException instead of returning, so callers must be ready for it. A user that
    ''' is found is neither returned nor used.
    ''' </summary>
    Private Sub EnsureUserExists(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Throw New InvalidOperationException("User not found")
    End Sub

    Private Sub ArchivePartyConnections(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim archived As String = GetSerializer()(party)
        LogInfo($"Archived connections for party: {partyId}")
    End Sub

    Private Sub ProcessStreamAccessUpdate(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' ProcessStreamConnectionsUpdate and MonitorStreamAccess make the same call, so changing
        ' this streaming call affects all three paths.
        StreamingService.StartStream(partyId)
        LogInfo($"Processed stream access update for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Sends the same last-activity payload as MonitorUserMetrics, but under
    ''' "UserMetricsMonitorUpdate". Analytics can therefore tell these events apart from that pair.
    ''' </summary>
    Private Sub UpdateUserMetricsMonitor(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim metrics = New Dictionary(Of String, Object) From {
            {"last_activity", user.LastActivity}
        }
        AnalyticsEngine.TrackEvent("UserMetricsMonitorUpdate", metrics)
        LogInfo($"Updated metrics monitor for user: {userId}")
    End Sub

    Private Sub CheckPartyConnections(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim participantCount = party.Participants.Count
        ' The limit is strict, so a party with 200 participants is not logged and one with 201 is.
        If participantCount > 200 Then
            LogInfo($"Very high connections for party: {partyId}")
        End If
    End Sub

    ''' <summary>
    ''' Counts entries in UserDatabase at call time, whereas UpdateAnalyticsMetrics counts parties.
    ''' </summary>
    Private Sub ProcessAnalyticsMetrics()
        Dim metrics = New Dictionary(Of String, Object) From {
            {"total_users", UserDatabase.Count}
        }
        AnalyticsEngine.TrackEvent("AnalyticsMetricsProcess", metrics)
        LogInfo("Processed analytics metrics")
    End Sub

    ''' <summary>
    ''' Only checks that the party exists, so the lookup is the whole validation.
    ''' ValidateStreamConnections behaves the same way.
    ''' </summary>
    Private Sub ValidatePartyConnections(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        LogInfo($"Validated connections for party: {partyId}")
    End Sub

    Private Sub ArchiveStreamConnections(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim archived As String = GetSerializer()(party)
        LogInfo($"Archived stream connections for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Mirrors ProcessUserAccess: only an online user is connected to streaming, and an offline one
    ''' is skipped. The log line is written either way.
    ''' </summary>
    Private Sub ReconnectOnlineUser(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        If user.IsOnline Then
            StreamingService.ConnectUser(userId)
        End If
        LogInfo($"Processed connections update for user: {userId}")
    End Sub

    Private Sub UpdatePartyMetricsMonitor(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("PartyMetricsMonitorUpdate", metrics)
        LogInfo($"Updated metrics monitor for party: {partyId}")
    End Sub

    Private Sub HandleStreamAccessTimeout(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        StreamingService.EndStream(partyId)
        LogInfo($"Handled stream access timeout for party: {partyId}")
    End Sub

    Private Sub ProcessPartyConnectionsUpdate(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        For Each participantId In party.Participants
            StreamingService.ConnectUser(participantId)
        Next

        LogInfo($"Processed connections update for party: {partyId}")
    End Sub

    Private Sub CheckAnalyticsMetrics()
        Dim metrics = New Dictionary(Of String, Object) From {
            {"total_parties", ActiveWatchParties.Count}
        }
        If metrics.Count = 0 Then
            LogInfo("No analytics metrics available")
        End If
    End Sub

    Private Sub ArchiveUserConnections(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim archived As String = GetSerializer()(user)
        LogInfo($"Archived connections for user: {userId}")
    End Sub

    Private Sub ProcessStreamConnectionsUpdate(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        StreamingService.StartStream(partyId)
        LogInfo($"Processed stream connections update for party: {partyId}")
    End Sub

    ''' <summary>
    ''' The payload is a new, empty dictionary, so the event carries nothing beyond its name
    ''' "AnalyticsConnections".
    ''' </summary>
    Private Sub UpdateAnalyticsConnections()
        Dim connections = New Dictionary(Of String, Object)()
        AnalyticsEngine.TrackEvent("AnalyticsConnections", connections)
        LogInfo("Updated analytics connections")
    End Sub

    ''' <summary>
    ''' Only an online user produces output. An offline or unknown user leaves no log entry.
    ''' </summary>
    Private Sub MonitorUserConnections(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        If user.IsOnline Then
            LogInfo($"Monitored connections for user: {userId}")
        End If
    End Sub

    Private Sub MonitorPartyAccess(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        BroadcastPartyUpdate(party)
        LogInfo($"Monitored access for party: {partyId}")
    End Sub

    Private Sub ValidateStreamConnections(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        LogInfo($"Validated stream connections for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Serializes the analytics dictionary instead of the party and does not check that the party
    ''' exists. ArchiveStreamMetricsMonitor does the same.
    ''' </summary>
    Private Sub ArchivePartyMetricsMonitor(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        Dim archived As String = GetSerializer()(metrics)
        LogInfo($"Archived metrics monitor for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Shares its shape with ValidateUserMetrics and ValidateUserConnections: the lookup is the
    ''' only check and the log line is the only effect.
    ''' </summary>
    Private Sub MonitorUserAccess(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        LogInfo($"Monitored access for user: {userId}")
    End Sub

    Private Sub UpdateStreamConnectionsMonitor(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        For Each participantId In party.Participants
            StreamingService.ConnectUser(participantId)
        Next

        LogInfo($"Updated stream connections monitor for party: {partyId}")
    End Sub

    ''' <summary>
    ''' Ends the party through EndWatchParty, just as HandlePartyDisconnection and
    ''' HandlePartyAccessTimeout do. Only the log text shows which case occurred.
    ''' </summary>
    Private Sub HandlePartyConnectionsTimeout(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        EndWatchParty(party)
        LogInfo($"Handled connections timeout for party: {partyId}")
    End Sub

    Private Sub ProcessPartyMetricsMonitorUpdate(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' UpdatePartyMetricsMonitor uses this same event name, so analytics sees both methods as
        ' one event stream.
        AnalyticsEngine.TrackEvent("PartyMetricsMonitorUpdate", metrics)
        LogInfo($"Processed metrics monitor update for party: {partyId}")
    End Sub

    Private Sub ValidateUserConnections(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        LogInfo($"Validated connections for user: {userId}")
    End Sub

    Private Sub ArchiveStreamMetricsMonitor(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        Dim archived As String = GetSerializer()(metrics)
        LogInfo($"Archived stream metrics monitor for party: {partyId}")
    End Sub

    Private Sub MonitorStreamAccess(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        StreamingService.StartStream(partyId)
        LogInfo($"Monitored stream access for party: {partyId}")
    End Sub

    Private Sub UpdatePartyAccessMonitor(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        BroadcastPartyUpdate(party)
        LogInfo($"Updated access monitor for party: {partyId}")
    End Sub
End Class
End Namespace

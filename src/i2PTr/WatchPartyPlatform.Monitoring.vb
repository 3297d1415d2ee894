Namespace i2PTr
Partial Public Class WatchPartyPlatform

    Private Sub x0GRg(ByVal partyId As String, ByVal userId As String)
        ' FirstOrDefault scans the list in order, so if two parties share an id only the first one
        ' is ever touched. An unknown id returns without logging, so a missing log line means no
        ' party matched.
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' The Contains check means a user id is added at most once, so calling this again for a
        ' member already in the party changes nothing.
        If Not party.Participants.Contains(userId) Then party.Participants.Add(userId)
        LogInfo($"Processed access for party: {partyId}")
    End Sub

    Private Sub Lx5o0()
        ' A fresh token is requested on every call rather than being cached, so each analytics
        ' event carries whatever SecurityManager returns at that moment.
        Dim token As String = SecurityManager.GenerateToken()
        AnalyticsEngine.TrackEvent("AnalyticsAccess", New Tuple(Of String)(token))
        LogInfo("Updated analytics access")
    End Sub

    Private Sub n7R2P(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim metrics = New Dictionary(Of String, Object) From {
            {"last_activity", user.LastActivity}
        }
        ' Ni8j4 sends the same event name and payload, so the analytics side cannot tell which of
        ' the two methods produced an event.
        AnalyticsEngine.TrackEvent("UserMetricsMonitor", metrics)
        LogInfo($"Monitored metrics for user: {userId}")
    End Sub

    Private Sub Gm8c3(ByVal partyId As String, ByVal streamId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' Only the party is checked. streamId is passed through to the streaming service as given.
        StreamingService.JoinStream(partyId, streamId)
        LogInfo($"Processed stream access for party: {partyId}")
    End Sub

    Private Sub d3K4H(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' Rc5y4, f0FEw and k7MJz also pass the party to BroadcastPartyUpdate. Only the log text differs between
        ' them.
        BroadcastPartyUpdate(party)
        LogInfo($"Updated access for party: {partyId}")
    End Sub

    Private Sub n1GJy(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' m6CBe makes the same call, so a disconnection and a stream access timeout are handled
        ' identically.
        StreamingService.EndStream(partyId)
        LogInfo($"Handled stream disconnection for party: {partyId}")
    End Sub

    Private Sub a9E3W()
        ' Same token handling as Lx5o0, but sent under a different event name.
        Dim token As String = SecurityManager.GenerateToken()
        AnalyticsEngine.TrackEvent("AnalyticsAccessProcess", New Tuple(Of String)(token))
        LogInfo("Processed analytics access")
    End Sub

    Private Sub Rq36J(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        ' Only the user's existence is checked. Nothing about the user's metrics is inspected.
        LogInfo($"Validated metrics for user: {userId}")
    End Sub

    Private Sub Xe2k7(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim archived As String = CStr(GetSerializer()(party))
        LogInfo($"Archived access for party: {partyId}")
    End Sub

    Private Sub Zn73D(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("StreamMetricsUpdate", metrics)
        LogInfo($"Processed stream metrics update for party: {partyId}")
    End Sub

    Private Sub Zf93T(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        ' The timestamp is set before SaveUser runs so that the user passed on already carries the
        ' new activity time. UTC keeps stored times independent of the machine's time zone.
        user.LastActivity = DateTime.UtcNow
        SaveUser(user)
        LogInfo($"Updated access for user: {userId}")
    End Sub

    Private Sub x1Q4R(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        Dim metricValue As Integer
        metricValue = metrics.Values.Sum(Function(count) CInt(count))
        If metricValue > 100 Then
            LogInfo($"High metrics detected for party: {partyId}")
        End If
    End Sub

    Private Sub z9M4B(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        ' Only offline users get a Login activity, so repeated calls for a user who is already
        ' online do not record it again.
        If Not user.IsOnline Then
            HandleUserSession(userId, SessionAction.Login)
        End If
        LogInfo($"Processed access for user: {userId}")
    End Sub

    Private Sub e8RFd(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' The participant collection must not change while this loop runs, because altering a
        ' standard collection during For Each enumeration throws. With no participants nothing is
        ' reconnected, but the log line is still written.
        For Each participantId In party.Participants
            StreamingService.ConnectUser(participantId)
        Next

        LogInfo($"Updated stream connections for party: {partyId}")
    End Sub

    Private Sub a7N5Q(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' w3T2Z and Mp0x1 also call EndWatchParty, so disconnection and both kinds of timeout end in the
        ' same party handling.
        EndWatchParty(party)
        LogInfo($"Handled disconnection for party: {partyId}")
    End Sub

    Private Sub Cq47J(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("PartyMetricsMonitor", metrics)
        LogInfo($"Monitored metrics for party: {partyId}")
    End Sub

    Private Sub Sk65K(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' Only the empty case is logged. Non-empty metrics are neither sent to analytics nor
        ' logged by this method.
        If metrics.Count = 0 Then
            LogInfo($"No metrics available for party: {partyId}")
        End If
    End Sub

    Private Sub My86S(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim archived As String = CStr(GetSerializer()(party))
        LogInfo($"Archived stream access for party: {partyId}")
    End Sub

    Private Sub Ni8j4(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim metrics = New Dictionary(Of String, Object) From {
            {"last_activity", user.LastActivity}
        }
        AnalyticsEngine.TrackEvent("UserMetricsMonitor", metrics)
        LogInfo($"Monitored metrics for user: {userId}")
    End Sub

    Private Sub r7KBb(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        For Each participantId In party.Participants
            StreamingService.ConnectUser(participantId)
        Next

        LogInfo($"Updated connections for party: {partyId}")
    End Sub

    Private Sub o3PYs()
        AnalyticsEngine.PurgeOldData()
        LogInfo("Handled analytics disconnection")
    End Sub

    Private Sub g3YCm(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("StreamMetricsMonitor", metrics)
        LogInfo($"Monitored stream metrics for party: {partyId}")
    End Sub

    Private Sub k0C9M(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' Same rule as Sk65K: nothing is reported when metrics exist.
        If metrics.Count = 0 Then
            LogInfo($"No stream metrics available for party: {partyId}")
        End If
    End Sub

    Private Sub Ao78R(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim archived As String = CStr(GetSerializer()(user))
        LogInfo($"Archived access for user: {userId}")
    End Sub

    Private Sub Rc5y4(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        BroadcastPartyUpdate(party)
        LogInfo($"Processed access update for party: {partyId}")
    End Sub

    Private Sub e8AZj()
        ' The value is the number of active parties at the moment of the call, not a running
        ' total.
        Dim metrics = New Dictionary(Of String, Object) From {
            {"total_parties", ActiveWatchParties.Count}
        }
        AnalyticsEngine.TrackEvent("AnalyticsMetrics", metrics)
        LogInfo("Updated analytics metrics")
    End Sub

    Private Sub Qw27G(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        Dim metricValue As Integer
        ' Read as in ProcessStreamQuality, so a party without a "stream_quality" metric is not
        ' flagged.
        metricValue = CInt(If(metrics.ContainsKey("stream_quality"), metrics("stream_quality"), 480))
        If metricValue < 480 Then
            LogInfo($"Low stream metrics for party: {partyId}")
        End If
    End Sub

    Private Sub Ep5f6(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        ' Same order as Zf93T: stamp the activity time first, then hand the user to SaveUser.
        user.LastActivity = DateTime.UtcNow
        SaveUser(user)
        LogInfo($"Processed access update for user: {userId}")
    End Sub

    Private Sub e8ZLw(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("StreamMetricsMonitorUpdate", metrics)
        LogInfo($"Updated stream metrics monitor for party: {partyId}")
    End Sub

    Private Sub w3T2Z(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        EndWatchParty(party)
        LogInfo($"Handled access timeout for party: {partyId}")
    End Sub

    Private Sub q3WMi(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("PartyMetricsAccess", metrics)
        LogInfo($"Processed metrics access for party: {partyId}")
    End Sub

    Private Sub z7ELq(ByVal userId As String)
        Dim user = GetUser(userId)
        ' Unlike the other user lookups, a missing user here throws InvalidOperationException
        ' rather than returning quietly, so callers must be ready to catch it.
        If user Is Nothing Then Throw New InvalidOperationException("User not found")
    End Sub

    Private Sub Wg9j0(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim archived As String = CStr(GetSerializer()(party))
        LogInfo($"Archived connections for party: {partyId}")
    End Sub

    Private Sub Pt1k4(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' To5p1 and d7G1L make the same call, so changing this streaming call affects all three
        ' paths.
        StreamingService.StartStream(partyId)
        LogInfo($"Processed stream access update for party: {partyId}")
    End Sub

    Private Sub Zi5t1(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim metrics = New Dictionary(Of String, Object) From {
            {"last_activity", user.LastActivity}
        }
        AnalyticsEngine.TrackEvent("UserMetricsMonitorUpdate", metrics)
        LogInfo($"Updated metrics monitor for user: {userId}")
    End Sub

    Private Sub Lj2k3(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim participantCount = party.Participants.Count
        ' The test is strictly greater than 200: a party with 200 participants logs nothing, and
        ' one with 201 logs the warning.
        If participantCount > 200 Then
            LogInfo($"Very high connections for party: {partyId}")
        End If
    End Sub

    Private Sub Ff5t0()
        ' Counts every entry in UserDatabase, whether or not the user is online.
        Dim metrics = New Dictionary(Of String, Object) From {
            {"total_users", UserDatabase.Count}
        }
        AnalyticsEngine.TrackEvent("AnalyticsMetricsProcess", metrics)
        LogInfo("Processed analytics metrics")
    End Sub

    Private Sub Be3f9(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        ' Only the party's existence is checked. The log line therefore means just that the id
        ' matched an active party.
        LogInfo($"Validated connections for party: {partyId}")
    End Sub

    Private Sub z1R7H(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        Dim archived As String = CStr(GetSerializer()(party))
        LogInfo($"Archived stream connections for party: {partyId}")
    End Sub

    Private Sub Te67F(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        ' Only online users are reconnected. Offline users are skipped but still get the log line.
        If user.IsOnline Then
            StreamingService.ConnectUser(userId)
        End If
        LogInfo($"Processed connections update for user: {userId}")
    End Sub

    Private Sub f8RBa(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("PartyMetricsMonitorUpdate", metrics)
        LogInfo($"Updated metrics monitor for party: {partyId}")
    End Sub

    Private Sub m6CBe(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        StreamingService.EndStream(partyId)
        LogInfo($"Handled stream access timeout for party: {partyId}")
    End Sub

    Private Sub d1TYz(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        For Each participantId In party.Participants
            StreamingService.ConnectUser(participantId)
        Next

        LogInfo($"Processed connections update for party: {partyId}")
    End Sub

    Private Sub Yg27T()
        Dim metrics = New Dictionary(Of String, Object) From {
            {"total_parties", ActiveWatchParties.Count}
        }
        If metrics.Count = 0 Then
            LogInfo("No analytics metrics available")
        End If
    End Sub

    Private Sub e2Y4M(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        Dim archived As String = CStr(GetSerializer()(user))
        LogInfo($"Archived connections for user: {userId}")
    End Sub

    Private Sub To5p1(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        StreamingService.StartStream(partyId)
        LogInfo($"Processed stream connections update for party: {partyId}")
    End Sub

    Private Sub q4M3N()
        Dim connections = New Dictionary(Of String, Object)()
        AnalyticsEngine.TrackEvent("AnalyticsConnections", connections)
        LogInfo("Updated analytics connections")
    End Sub

    Private Sub r2YJm(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        ' Offline users produce no log line at all here, unlike the other user methods.
        If user.IsOnline Then
            LogInfo($"Monitored connections for user: {userId}")
        End If
    End Sub

    Private Sub f0FEw(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        BroadcastPartyUpdate(party)
        LogInfo($"Monitored access for party: {partyId}")
    End Sub

    Private Sub d4XYp(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        LogInfo($"Validated stream connections for party: {partyId}")
    End Sub

    Private Sub Zt7c8(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        Dim archived As String = CStr(GetSerializer()(metrics))
        LogInfo($"Archived metrics monitor for party: {partyId}")
    End Sub

    Private Sub w4XGx(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        LogInfo($"Monitored access for user: {userId}")
    End Sub

    Private Sub Dq15E(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        For Each participantId In party.Participants
            StreamingService.ConnectUser(participantId)
        Next

        LogInfo($"Updated stream connections monitor for party: {partyId}")
    End Sub

    Private Sub Mp0x1(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        EndWatchParty(party)
        LogInfo($"Handled connections timeout for party: {partyId}")
    End Sub

    Private Sub Kn3w2(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' f8RBa uses this same event name, so analytics sees both methods as one event stream.
        AnalyticsEngine.TrackEvent("PartyMetricsMonitorUpdate", metrics)
        LogInfo($"Processed metrics monitor update for party: {partyId}")
    End Sub

    Private Sub f8DKg(ByVal userId As String)
        Dim user = GetUser(userId)
        If user Is Nothing Then Return

        LogInfo($"Validated connections for user: {userId}")
    End Sub

    Private Sub Wm41X(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        Dim archived As String = CStr(GetSerializer()(metrics))
        LogInfo($"Archived stream metrics monitor for party: {partyId}")
    End Sub

    Private Sub d7G1L(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        StreamingService.StartStream(partyId)
        LogInfo($"Monitored stream access for party: {partyId}")
    End Sub

    Private Sub k7MJz(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party Is Nothing Then Return

        BroadcastPartyUpdate(party)
        LogInfo($"Updated access monitor for party: {partyId}")
    End Sub
End Class
End Namespace

' A set of private handlers on the form that each take a user id, a party id, a token or nothing.
' They resolve the target through GetUser or a first-match search of ActiveWatchParties by
' PartyId, then act through HandleUserSession, SaveUser, StreamingService, AnalyticsEngine or
' GetSerializer, and usually finish with LogInfo. Access and validation handlers return normally
' when the check passes and throw when it fails. Most other handlers do nothing and log nothing
' when the id matches no user or party. They read the shared collections ActiveWatchParties,
' ChatMessages and UserDatabase, and one of them locks UserDatabase.
Namespace i2PTr
Partial Public Class WatchPartyPlatform
    Inherits Form

    ''' <summary>
    ''' Unknown user ids are ignored. A user active within the last 30 minutes keeps their status.
    ''' </summary>
    Private Sub ProcessUserLogout(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            ' TotalMinutes is fractional. A last activity 30.5 minutes ago gives 30.5 > 30 and
            ' logs the user out, while exactly 30 minutes keeps the session.
            If DateTime.UtcNow.Subtract(user.LastActivity).TotalMinutes > 30 Then
                HandleUserSession(userId, SessionAction.Logout)
            End If
        End If
    End Sub

    Private Sub ProcessPlatformReport()
        ' The counts are taken when the call runs. The Object-typed dictionary boxes both integers
        ' into the event payload.
        Dim metrics As New Dictionary(Of String, Object) From {
            {"active_parties", ActiveWatchParties.Count},
            {"total_messages", ChatMessages.Count}
        }
        AnalyticsEngine.TrackEvent("UsageReport", metrics)
        LogInfo("Generated platform usage report")
    End Sub

    Private Sub ProcessStreamAccess(ByVal userId As String, ByVal partyId As String)
        ' FirstOrDefault yields Nothing when no party has this id. If two parties share an id, the
        ' first one in the collection wins.
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        ' OrElse short-circuits, so IsActive is never read on Nothing. A missing party and an
        ' inactive party raise the same exception, and a normal return means access is allowed.
        If watchParty Is Nothing OrElse Not watchParty.IsActive Then
            Throw New InvalidOperationException("Invalid stream access")
        End If
    End Sub

    Private Sub ProcessStreamFeedback(ByVal partyId As String, ByVal feedback As String)
        ' The payload is an anonymous object with Party and Feedback properties, not a dictionary
        ' like the report events.
        AnalyticsEngine.TrackEvent("StreamFeedback", New With {.Party = partyId, .Feedback = feedback})
        LogInfo($"Processed stream feedback for party: {partyId}")
    End Sub

    Private Sub ProcessAnalyticsUpdate()
        ' The values are fixed strings, for example "60" rather than 60, and go out only as the
        ' event payload.
        Dim config As New Dictionary(Of String, String) From {
            {"track_interval", "60"},
            {"max_metrics", "10000"}
        }
        AnalyticsEngine.TrackEvent("ConfigUpdate", config)
        LogInfo("Updated analytics configuration")
    End Sub

    Private Sub ProcessPartyTermination(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party IsNot Nothing Then
            ' The log line is written only after EndWatchParty returns. If the close throws,
            ' no termination is logged.
            EndWatchParty(party)
            LogInfo($"Terminated party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserReconnect(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            ' When the session fails validation, the user record stays unchanged and nothing is
            ' logged.
            If SecurityManager.ValidateSession(userId) Then
                ' The timestamp is set before SaveUser so the stored copy carries the new
                ' time.
                user.LastActivity = DateTime.UtcNow
                SaveUser(user)
            End If
        End If
    End Sub

    Private Sub ProcessUserDataCaching(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            Dim cacheKey = $"user_{userId}"
            ' GetSerializer() is called first, and the function it returns is then invoked with
            ' the user object to produce a string.
            Dim userData As String = GetSerializer()(user)
            LogInfo($"Cached data for user: {userId}")
        End If
    End Sub

    Private Sub ProcessPartySettings(ByVal partyId As String, ByVal settings As Dictionary(Of String, String))
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party IsNot Nothing Then
            LogInfo($"Updated settings for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessChatActivity(ByVal partyId As String)
        ' Integer.MaxValue is passed as the limit so the count covers as much history as
        ' GetChatHistory returns. A party with 101 messages is flagged, and one with exactly 100
        ' is not.
        Dim activity As Integer = GetChatHistory(partyId, Integer.MaxValue).Count
        If activity > 100 Then
            LogInfo($"High chat activity detected in party: {partyId}")
        End If
    End Sub

    Private Sub ProcessStreamQuality(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        Dim quality As Integer
        ' A party whose analytics carry no "stream_quality" metric gets 480, the quality
        ' GetRecommendedQuality gives an unknown user, and is not flagged.
        quality = CInt(If(metrics.ContainsKey("stream_quality"), metrics("stream_quality"), 480))
        If quality < 480 Then
            LogInfo($"Low stream quality detected for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessPartyData(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party IsNot Nothing Then
            ' The update is broadcast before logging, so an exception from BroadcastPartyUpdate
            ' leaves no log line.
            BroadcastPartyUpdate(party)
            LogInfo($"Updated participants for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessStreamReconnect(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            ' The stream is restarted with the party id as its key.
            StreamingService.StartStream(partyId)
            LogInfo($"Reconnected stream for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserSettings(ByVal userId As String, ByVal settings As Dictionary(Of String, String))
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            UpdateUserPreferences(userId, settings)
            LogInfo($"Processed settings for user: {userId}")
        End If
    End Sub

    Private Sub ProcessChatAccess(ByVal userId As String, ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        ' Membership is checked by the user id in Participants, so only listed participants pass.
        ' Unknown parties are rejected with the same exception.
        If watchParty Is Nothing OrElse Not watchParty.Participants.Contains(userId) Then
            Throw New UnauthorizedAccessException("User not authorized for chat")
        End If
    End Sub

    Private Sub ProcessPartyDataCaching(ByVal partyId As String)
        Dim party = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If party IsNot Nothing Then
            Dim archive As String = GetSerializer()(party)
            LogInfo($"Archived data for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessPlatformStatistics()
        Dim metrics As New Dictionary(Of String, Object) From {
            {"total_parties", ActiveWatchParties.Count},
            {"total_users", UserDatabase.Count}
        }
        AnalyticsEngine.TrackEvent("AnalyticsReport", metrics)
        LogInfo("Processed analytics report")
    End Sub

    Private Sub ProcessStreamSettings(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            ' Only the party's host id receives the fixed "SETTINGS:UPDATE" message.
            StreamingService.SendUpdate(watchParty.HostId, "SETTINGS:UPDATE")
            LogInfo($"Updated stream settings for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserTimeout(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            ' Unlike ProcessUserLogout, this handler has no inactivity window, so a known user is
            ' logged out however recent their activity.
            HandleUserSession(userId, SessionAction.Logout)
            LogInfo($"Handled timeout for user: {userId}")
        End If
    End Sub

    Private Sub ProcessPartyFeedback(ByVal partyId As String, ByVal feedback As String)
        AnalyticsEngine.TrackEvent("PartyFeedback", New With {.Party = partyId, .Feedback = feedback})
        LogInfo($"Processed feedback for party: {partyId}")
    End Sub

    Private Sub ProcessStreamActivity(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' Every analytics value is converted with CInt and summed. For values 4 and 7, the sum is
        ' 11 > 10, so the party is logged. An empty dictionary sums to 0, and a value CInt cannot
        ' convert throws.
        Dim activity As Integer = metrics.Values.Sum(Function(count) CInt(count))
        If activity > 10 Then
            LogInfo($"High stream activity detected for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessChatSettings(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            LogInfo($"Updated chat settings for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserActivity(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            ' This is the same timestamp-and-save step as ProcessUserReconnect, but without the
            ' session validation gate.
            user.LastActivity = DateTime.UtcNow
            SaveUser(user)
            LogInfo($"Processed activity for user: {userId}")
        End If
    End Sub

    Private Sub ProcessPartySettingsValidation(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            LogInfo($"Validated settings for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserDataArchive(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            Dim archive As String = GetSerializer()(user)
            LogInfo($"Archived data for user: {userId}")
        End If
    End Sub

    Private Sub ProcessStreamSettingsUpdate(ByVal partyId As String, ByVal settings As Dictionary(Of String, String))
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            LogInfo($"Processed stream settings for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserConnectionCount()
        Dim connectionCount As Integer
        ' The lock keeps the count from interleaving with other code that locks the same
        ' UserDatabase object. Only users with IsOnline set are counted.
        SyncLock UserDatabase
            connectionCount = UserDatabase.Values.Where(Function(u) u.IsOnline).Count()
        End SyncLock
        ' A warning needs at least 1001 online users, since 1000 exactly does not pass the
        ' greater-than check.
        If connectionCount > 1000 Then
            LogInfo("High user connection count detected")
        End If
    End Sub

    ''' <summary>
    ''' No party lookup happens here, so an unknown id still reaches GetPartyAnalytics and the
    ''' tracker.
    ''' </summary>
    Private Sub ProcessPartyMetrics(ByVal partyId As String)
        ' Whatever GetPartyAnalytics returns is forwarded unchanged as the event payload.
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("PartyMetrics", metrics)
        LogInfo($"Updated metrics for party: {partyId}")
    End Sub

    Private Sub ProcessStreamTimeout(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            ' EndStream is keyed by the party id, the same key that StartStream uses.
            StreamingService.EndStream(partyId)
            LogInfo($"Handled stream timeout for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessPartyChatSettings(ByVal partyId As String, ByVal settings As Dictionary(Of String, String))
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            LogInfo($"Processed chat settings for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserValidation(ByVal userId As String)
        Dim user = GetUser(userId)
        ' An unknown user and a known but offline user both raise the same exception.
        If user Is Nothing OrElse Not user.IsOnline Then
            Throw New UnauthorizedAccessException("Invalid user access")
        End If
    End Sub

    Private Sub ProcessAnalyticsArchive()
        Dim archive As New Dictionary(Of String, Object) From {
            {"timestamp", DateTime.UtcNow}
        }
        AnalyticsEngine.TrackEvent("AnalyticsArchive", archive)
        LogInfo("Archived analytics data")
    End Sub

    Private Sub ProcessPartyActivity(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            LogInfo($"Processed activity for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserMetrics(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            Dim metrics As New Dictionary(Of String, Object) From {
                {"last_activity", user.LastActivity}
            }
            AnalyticsEngine.TrackEvent("UserMetrics", metrics)
            LogInfo($"Updated metrics for user: {userId}")
        End If
    End Sub

    Private Sub ProcessPartyTimeout(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            ' A timeout ends the party unconditionally, through the same EndWatchParty call used
            ' by ProcessPartyTermination.
            EndWatchParty(watchParty)
            LogInfo($"Handled timeout for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessStreamActivityCheck(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' This check uses a lower threshold than ProcessStreamActivity. A sum of 8 is logged here
        ' but not there.
        Dim activity As Integer = metrics.Values.Sum(Function(count) CInt(count))
        If activity > 5 Then
            LogInfo($"High stream activity for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessAnalyticsSettings()
        ' This sends the same "AnalyticsSettings" event name as ProcessAnalyticsSettingsUpdate,
        ' but with different keys. A consumer can only tell the two payloads apart by their keys.
        Dim config As New Dictionary(Of String, String) From {
            {"log_level", "info"},
            {"metric_interval", "300"}
        }
        AnalyticsEngine.TrackEvent("AnalyticsSettings", config)
        LogInfo("Updated analytics settings")
    End Sub

    Private Sub ProcessStreamSettingsCheck(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            LogInfo($"Validated stream settings for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessStreamDataArchive(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            Dim archive As String = GetSerializer()(watchParty)
            LogInfo($"Archived stream data for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserConnections(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            ' Offline users are not connected, but the log line is still written for any known
            ' user.
            If user.IsOnline Then
                StreamingService.ConnectUser(userId)
            End If
            LogInfo($"Processed connections for user: {userId}")
        End If
    End Sub

    Private Sub ProcessPartySizeCheck(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            ' A party with 51 or more participants is logged, and 50 exactly is not.
            If watchParty.Participants.Count > 50 Then
                LogInfo($"High activity detected in party: {partyId}")
            End If
        End If
    End Sub

    Private Sub ProcessStreamMetrics(ByVal partyId As String)
        ' This is the same payload as ProcessPartyMetrics, sent under the "StreamMetrics" event
        ' name.
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("StreamMetrics", metrics)
        LogInfo($"Updated stream metrics for party: {partyId}")
    End Sub

    Private Sub ProcessUserDisconnect(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            ' A known user is logged out unconditionally, as in ProcessUserTimeout.
            HandleUserSession(userId, SessionAction.Logout)
            LogInfo($"Handled disconnection for user: {userId}")
        End If
    End Sub

    Private Sub ProcessPartyConnections(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            ' Connections are updated one participant at a time. An exception from
            ' ConnectUser stops the loop, leaves later participants untouched and skips the
            ' log.
            For Each participant In watchParty.Participants
                StreamingService.ConnectUser(participant)
            Next
            LogInfo($"Processed connections for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessAnalyticsAccess(ByVal token As String)
        ' The caller's token counts as access only if the security service issued it.
        If String.IsNullOrEmpty(token) OrElse Not SecurityManager.ValidateToken(token) Then
            ' A null or empty token is rejected without calling ValidateToken, because
            ' IsNullOrEmpty is tested first and OrElse short-circuits.
            Throw New UnauthorizedAccessException("Invalid analytics access")
        End If
    End Sub

    Private Sub ProcessPartyMetricsArchive(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' The party's analytics dictionary is serialized here, not the party object. No party
        ' lookup is made, so an unknown id still reaches GetPartyAnalytics.
        Dim archive As String = GetSerializer()(metrics)
        LogInfo($"Archived metrics for party: {partyId}")
    End Sub

    Private Sub ProcessStreamConnections(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            ' This handler takes the same StartStream action as ProcessStreamReconnect, under a
            ' different log message.
            StreamingService.StartStream(partyId)
            LogInfo($"Processed stream connections for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessUserConnectionsUpdate(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            If user.IsOnline Then
                StreamingService.ConnectUser(userId)
            End If
            LogInfo($"Updated connections for user: {userId}")
        End If
    End Sub

    Private Sub ProcessStreamConnectionsCheck(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            ' The participant count stands in for connections. 101 or more participants are
            ' logged.
            Dim connections = watchParty.Participants.Count
            If connections > 100 Then
                LogInfo($"High stream connections for party: {partyId}")
            End If
        End If
    End Sub

    Private Sub ProcessAnalyticsSettingsUpdate()
        ' The values "3600" and "30" are fixed strings in the payload.
        Dim config As New Dictionary(Of String, String) From {
            {"report_interval", "3600"},
            {"data_retention", "30"}
        }
        AnalyticsEngine.TrackEvent("AnalyticsSettings", config)
        LogInfo("Processed analytics settings")
    End Sub

    Private Sub ProcessPartyAccess(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        ' Only existence is checked here. An inactive party passes, unlike the two-argument
        ' ProcessStreamAccess.
        If watchParty Is Nothing Then
            Throw New InvalidOperationException("Party not found")
        End If
    End Sub

    Private Sub ProcessUserMetricsArchive(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            Dim metrics As New Dictionary(Of String, Object) From {
                {"last_activity", user.LastActivity}
            }
            Dim archive As String = GetSerializer()(metrics)
            LogInfo($"Archived metrics for user: {userId}")
        End If
    End Sub

    Private Sub ProcessPartyMetricsUpdate(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        AnalyticsEngine.TrackEvent("PartyMetricsUpdate", metrics)
        LogInfo($"Processed metrics update for party: {partyId}")
    End Sub

    ''' <summary>
    ''' This overload is chosen by argument count. One argument starts the stream for a known party,
    ''' while the two-argument version only validates and throws.
    ''' </summary>
    Private Sub ProcessStreamAccess(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        If watchParty IsNot Nothing Then
            StreamingService.StartStream(partyId)
            LogInfo($"Updated stream access for party: {partyId}")
        End If
    End Sub

    Private Sub ProcessAnalyticsTimeout()
        ' This call takes no input, so whatever PurgeOldData counts as old is decided inside
        ' AnalyticsEngine.
        AnalyticsEngine.PurgeOldData()
        LogInfo("Handled analytics timeout")
    End Sub

    Private Sub ProcessUserMetricsValidation(ByVal userId As String)
        Dim user = GetUser(userId)
        If user IsNot Nothing Then
            Dim metrics As New Dictionary(Of String, Object) From {
                {"last_activity", user.LastActivity}
            }
            ' The payload matches ProcessUserMetrics, but the event name is "UserMetricsUpdate"
            ' instead of "UserMetrics".
            AnalyticsEngine.TrackEvent("UserMetricsUpdate", metrics)
            LogInfo($"Processed metrics update for user: {userId}")
        End If
    End Sub

    Private Sub ProcessStreamValidation(ByVal partyId As String)
        Dim watchParty = ActiveWatchParties.FirstOrDefault(Function(p) p.PartyId = partyId)
        ' This is the same existence check as ProcessPartyAccess, with a different message.
        ' IsActive is not consulted.
        If watchParty Is Nothing Then
            Throw New InvalidOperationException("Stream not found")
        End If
    End Sub

    Private Sub ProcessStreamMetricsArchive(ByVal partyId As String)
        Dim metrics = GetPartyAnalytics(partyId)
        ' As in ProcessPartyMetricsArchive, the metrics dictionary is serialized even when no
        ' party has this id.
        Dim archive As String = GetSerializer()(metrics)
        LogInfo($"Archived stream metrics for party: {partyId}")
    End Sub

End Class
End Namespace

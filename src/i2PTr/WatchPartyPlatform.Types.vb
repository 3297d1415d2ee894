Imports System.Collections.Concurrent

Namespace i2PTr
Partial Public Class WatchPartyPlatform
    Partial Private Class UserAccount
        Public Property LastLogin As DateTime
        Public Property LastActivity As DateTime
        Public Property IsOnline As Boolean
        ''' <summary>
        ''' This is Nothing until assigned. Once set, the concurrent dictionary allows reads and
        ''' writes from several threads.
        ''' </summary>
        Public Property Preferences As ConcurrentDictionary(Of String, String)
    End Class

    Private Class WatchParty
        Public Property PartyId As String
        Public Property Name As String
        Public Property HostId As String
        Public Property StartTime As DateTime
        ''' <summary>
        ''' DateTime is a value type, so an unset EndTime reads as DateTime.MinValue rather than
        ''' Nothing.
        ''' </summary>
        Public Property EndTime As DateTime
        ''' <summary>
        ''' This is Nothing until assigned because there is no initializer. List(Of T) is not
        ''' thread-safe, unlike Preferences in UserAccount.
        ''' </summary>
        Public Property Participants As List(Of String)
        Public Property IsActive As Boolean
        Public Property IsStarted As Boolean
    End Class

    Private Class ChatMessage
        Public Property MessageId As String
        Public Property UserId As String
        Public Property Content As String
        Public Property Timestamp As DateTime
        Public Property PartyId As String
    End Class

    Private Class PartyUpdate
        Public Property PartyId As String
        Public Property Name As String
        ''' <summary>
        ''' This count is stored apart from any participant list, so whoever fills it must keep it
        ''' in step.
        ''' </summary>
        Public Property ParticipantCount As Integer
        Public Property IsActive As Boolean
    End Class

    Private Class PartyInvite
        Public Property PartyId As String
        Public Property InviterId As String
        ''' <summary>
        ''' If unset, Expiry is DateTime.MinValue, which is earlier than any real time.
        ''' </summary>
        Public Property Expiry As DateTime
        Public Property Token As String
    End Class

    Private Class LogEntry
        Public Property Timestamp As DateTime
        Public Property Message As String
        Public Property Level As LogLevel
    End Class

    Private Class StreamingServer
        Private ReadOnly _connectionString As String

        Public Sub New(connectionString As String)
            _connectionString = connectionString
        End Sub

        Public Sub ConnectUser(id As String)
        End Sub

        Public Sub DisconnectUser(id As String)
        End Sub

        Public Sub SendUpdate(id As String, value As String)
        End Sub

        Public Sub DeliverChatMessage(id As String, value As String)
        End Sub

        Public Sub StartStream(id As String)
        End Sub

        Public Sub EndStream(id As String)
        End Sub

        Public Sub JoinStream(id As String, value As String)
        End Sub

        Public Function GetStreamStats(id As String) As StreamStats
            ' Builds a new StreamStats on each call, with Bandwidth left at its Integer default of 0.
            Return New StreamStats()
        End Function
    End Class

    Private Class SecurityService
        Private ReadOnly _encryptionLevel As EncryptionLevel
        Private ReadOnly _issuedTokens As New ConcurrentDictionary(Of String, Boolean)()

        Public Sub New(level As EncryptionLevel)
            _encryptionLevel = level
        End Sub

        Public Function SanitizeInput(text As String) As String
            Return text
        End Function

        Public Function Encrypt(text As String) As String
            Return text
        End Function

        Public Function GenerateToken() As String
            ' Returns a fresh GUID string in the default "D" format (36 characters with hyphens)
            ' on each call, so repeated calls give distinct tokens in practice.
            ' Each one is kept for ValidateToken.
            Dim token As String = Guid.NewGuid().ToString()
            _issuedTokens(token) = True
            Return token
        End Function

        Public Function ValidateSession(token As String) As Boolean
            Return True
        End Function

        Public Function ValidateToken(input As String) As Boolean
            Return input IsNot Nothing AndAlso _issuedTokens.ContainsKey(input)
        End Function
    End Class

    ''' <summary>
    ''' Stands in for the analytics database: it keeps the events and log entries in memory.
    ''' </summary>
    Private Class AnalyticsDatabase
        Private ReadOnly _dbConnection As String
        Private ReadOnly _events As New List(Of Tuple(Of String, Object, DateTime))()
        Private ReadOnly _entries As New List(Of LogEntry)()

        Public Sub New(connectionString As String)
            _dbConnection = connectionString
        End Sub

        Public Sub TrackEvent(eventName As String, data As Object)
            SyncLock _events
                _events.Add(Tuple.Create(eventName, data, DateTime.UtcNow))
            End SyncLock
        End Sub

        Public Sub WriteLog(entry As LogEntry)
            SyncLock _entries
                _entries.Add(entry)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Drops what is older than 30 days, the longest window any caller asks for.
        ''' </summary>
        Public Sub PurgeOldData()
            Dim cutoff = DateTime.UtcNow.AddDays(-30)
            SyncLock _events
                _events.RemoveAll(Function(e) e.Item3 < cutoff)
            End SyncLock
            SyncLock _entries
                _entries.RemoveAll(Function(e) e.Timestamp < cutoff)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The count per event name of the events since the given time whose data, as JSON text,
        ''' mentions the key.
        ''' </summary>
        Public Function GetAnalytics(key As String, since As DateTime) As Dictionary(Of String, Object)
            SyncLock _events
                Return _events.Where(Function(e) e.Item3 >= since AndAlso Newtonsoft.Json.JsonConvert.SerializeObject(e.Item2).Contains(key)) _
                    .GroupBy(Function(e) e.Item1).ToDictionary(Function(g) g.Key, Function(g) CObj(g.Count()))
            End SyncLock
        End Function
    End Class

    Private Class StreamStats
        Public Property Bandwidth As Integer
    End Class

    ''' <summary>
    ''' Carries only a message; no constructor takes an inner exception.
    ''' </summary>
    Private Class PlatformException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Enum SessionAction
        Login
        Logout
        Update
    End Enum

    Private Enum EncryptionLevel
        High
    End Enum

    Private Enum LogLevel
        Info
    End Enum

    Private Class ModerationResult
        Public Property MessageId As String
        Public Property Content As String
    End Class

    ''' <summary>
    ''' The reward amount in the reward data (an Integer) is the points each participant gets.
    ''' </summary>
    Private Class RewardCalculator
        Public Function CalculatePoints(rewardData As Object) As Integer
            Return CInt(rewardData)
        End Function
    End Class

    ''' <summary>
    ''' Keeps the numeric metrics as trend values; other metrics carry no trend.
    ''' </summary>
    Private Class TrendAggregator
        Public Function ProcessMetrics(metrics As Dictionary(Of String, Object)) As Dictionary(Of String, Double)
            Return metrics.Where(Function(m) IsNumeric(m.Value)).ToDictionary(Function(m) m.Key, Function(m) CDbl(m.Value))
        End Function
    End Class

    Private Class EngagementRecommendation
        Public Property Name As String
        Public Property Value As Object
        Public Property IsRelevant As Boolean
    End Class

    ''' <summary>
    ''' One recommendation per metric, relevant when its value is a positive number.
    ''' </summary>
    Private Class RecommendationBuilder
        Public Function GenerateRecommendations(metrics As Dictionary(Of String, Object)) As List(Of Object)
            Return metrics.Select(Function(m) CObj(New EngagementRecommendation With {
                .Name = m.Key,
                .Value = m.Value,
                .IsRelevant = IsNumeric(m.Value) AndAlso CDbl(m.Value) > 0
            })).ToList()
        End Function
    End Class

    ''' <summary>
    ''' The number of participant streams and their average bandwidth (0 with no streams).
    ''' </summary>
    Private Class StreamEvaluator
        Public Function Evaluate(streams As List(Of StreamStats)) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"stream_count", streams.Count},
                {"average_bandwidth", If(streams.Count = 0, 0.0, streams.Average(Function(s) s.Bandwidth))}
            }
        End Function
    End Class

    ''' <summary>
    ''' Draws each count as a bar, scaled to the largest, on a 200 × 100 bitmap.
    ''' </summary>
    Private Class VisualRenderer
        Public Function BuildRender(visuals As Dictionary(Of String, Integer)) As Bitmap
            Dim render As New Bitmap(200, 100)
            Dim largest As Integer = Math.Max(1, visuals.Values.DefaultIfEmpty(0).Max())
            Dim barWidth As Integer = render.Width \ Math.Max(1, visuals.Count)
            Using g As Graphics = Graphics.FromImage(render)
                g.Clear(Color.White)
                For i As Integer = 0 To visuals.Count - 1
                    Dim barHeight As Integer = visuals.Values(i) * render.Height \ largest
                    g.FillRectangle(Brushes.SteelBlue, i * barWidth + 2, render.Height - barHeight, barWidth - 4, barHeight)
                Next
            End Using
            Return render
        End Function
    End Class

    ''' <summary>
    ''' Counts the messages' sentiments with the commentary sentiment rule.
    ''' </summary>
    Private Class SentimentAggregator
        Public Function AggregateSentiments(messages As List(Of Object)) As Dictionary(Of String, Integer)
            Dim rule As New FanCommentary()
            Dim counts As New Dictionary(Of String, Integer) From {{"Positive", 0}, {"Negative", 0}, {"Neutral", 0}}
            For Each message In messages
                counts(rule.AnalyzeSentiment(message.Content)) += 1
            Next
            Return counts
        End Function
    End Class

    ''' <summary>
    ''' One entry per user with their message count, most first.
    ''' </summary>
    Private Class ActivityAnalyzer
        Public Function ProcessEvents(metrics As Dictionary(Of String, Object), events As List(Of Object)) As List(Of Object)
            Return events.GroupBy(Function(e) CStr(e.UserId)).OrderByDescending(Function(g) g.Count()) _
                .Select(Function(g) CObj(New KeyValuePair(Of String, Integer)(g.Key, g.Count()))).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Projects the participant count for each day ahead at the daily "growth_rate" metric (a
    ''' fraction); without that metric the projection is flat.
    ''' </summary>
    Private Class GrowthModel
        Private ReadOnly _days As Integer

        Public Sub New(days As Integer)
            _days = days
        End Sub

        Public Function ProjectGrowth(metrics As Dictionary(Of String, Object), participantCount As Integer) As List(Of Integer)
            Dim rate As Double = If(metrics.ContainsKey("growth_rate") AndAlso IsNumeric(metrics("growth_rate")), CDbl(metrics("growth_rate")), 0.0)
            Return Enumerable.Range(1, Math.Max(0, _days)).Select(Function(day) CInt(participantCount * Math.Pow(1 + rate, day))).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Counts the messages per hour (UTC) into the graph and returns it.
    ''' </summary>
    Private Class GraphBuilder
        Public Function BuildGraph(graph As SortedDictionary(Of DateTime, Integer), messages As IEnumerable(Of Object)) As SortedDictionary(Of DateTime, Integer)
            For Each message In messages
                Dim stamp As DateTime = message.Timestamp
                Dim hour As New DateTime(stamp.Year, stamp.Month, stamp.Day, stamp.Hour, 0, 0, DateTimeKind.Utc)
                graph(hour) = If(graph.ContainsKey(hour), graph(hour), 0) + 1
            Next
            Return graph
        End Function
    End Class

End Class
End Namespace

Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Resources
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Namespace i2PTr
''' <summary>
''' Thread-safe class to track votes for Man of the Match participants.
''' </summary>
Public Class ManOfTheMatchVoting
#Region "Private Fields"
    ''' <summary>
    ''' Thread safety lock object
    ''' </summary>
    Private ReadOnly _lock As New Object()

    ''' <summary>
    ''' Dictionary to store vote counts for each player
    ''' </summary>
    Private _votes As New Dictionary(Of String, Integer)()

    ''' <summary>
    ''' List of players in the current voting
    ''' </summary>
    Private _players As New List(Of String)()

    ''' <summary>
    ''' Total number of votes cast
    ''' </summary>
    Private _totalVotes As Integer

    ''' <summary>
    ''' Time of the last vote update
    ''' </summary>
    Private _lastUpdateTime As DateTime

    ''' <summary>
    ''' Current leading player based on votes
    ''' </summary>
    Private _maxVotesPlayer As String = String.Empty

    ''' <summary>
    ''' Flag indicating if voting is currently active
    ''' </summary>
    Private _isVotingActive As Boolean
#End Region

#Region "Custom Event"
    ''' <summary>
    ''' Handler for vote updates with the current leading player
    ''' </summary>
    Public Delegate Sub VotesUpdatedEventHandler(playerName As String, votes As Integer, totalVotes As Integer)

    ''' <summary>
    ''' Event that fires when votes are updated with the current leading player
    ''' </summary>
    Public Event VotesUpdated As VotesUpdatedEventHandler
#End Region

#Region "Voting Control Methods"
    ''' <summary>
    ''' Starts the voting process
    ''' </summary>
    Public Sub StartVoting()
        SyncLock _lock
            _isVotingActive = True
            ' SyncLock is reentrant, so the nested lock taken in ResetVotes does not block here.
            ResetVotes()
            _lastUpdateTime = DateTime.UtcNow
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops the voting process
    ''' </summary>
    Public Sub StopVoting()
        SyncLock _lock
            ' Pending async votes check _isVotingActive under the lock, so they are dropped once
            ' this runs.
            _isVotingActive = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resets all votes to zero
    ''' </summary>
    Public Sub ResetVotes()
        SyncLock _lock
            ' Keys are copied first, because assigning through the indexer while enumerating the
            ' Keys collection throws InvalidOperationException on .NET Framework. Players stay
            ' registered; only their counts are zeroed.
            For Each player In _votes.Keys.ToList()
                _votes(player) = 0
            Next
            _totalVotes = 0
            _maxVotesPlayer = String.Empty
            _lastUpdateTime = DateTime.UtcNow
            OnVotesUpdated()
        End SyncLock
    End Sub
#End Region

#Region "Vote Management Methods"
    ''' <summary>
    ''' Increments the vote count for a specific player if voting is active
    ''' </summary>
    ''' <param name="playerName">The name of the player to vote for</param>
    Public Sub IncrementVote(playerName As String)
        ' An empty string also throws ArgumentNullException here.
        If String.IsNullOrEmpty(playerName) Then
            Throw New ArgumentNullException(NameOf(playerName))
        End If

        SyncLock _lock
            ' Votes while inactive, or for names not yet added with EnsurePlayerExists, are
            ' dropped without error.
            If Not _isVotingActive Then Return
            If Not _votes.ContainsKey(playerName) Then Return

            _votes(playerName) += 1
            _totalVotes += 1
            _lastUpdateTime = DateTime.UtcNow
            UpdateLeadingPlayer()
            OnVotesUpdated()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Displays the current voting results in a formatted table and clears the console
    ''' </summary>
    Public Sub DisplayResults()
        SyncLock _lock
            Console.Clear()
            Console.WriteLine("Man of the Match Voting Results:")
            For Each player In _players
                Dim votes As Integer = _votes(player)
                ' A zero total shows 0% rather than dividing by zero; 3 of 8 votes shows 37.50%.
                ' Every name in _players must be a key in _votes or the indexer throws.
                ' EnsurePlayerExists, RemovePlayer and RemoveZeroVotePlayers change both together.
                Dim percentage As Double = If(_totalVotes > 0, (votes / _totalVotes) * 100, 0.0)
                Console.WriteLine($"{player}: {votes} votes ({percentage:F2}%)")
            Next
            Console.WriteLine($"Total Votes: {_totalVotes}")
            Console.WriteLine($"Current Leader: {_maxVotesPlayer}")
            Console.WriteLine($"Last Update: {_lastUpdateTime}")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Simulates random voting for a specified duration in seconds
    ''' </summary>
    ''' <param name="durationSeconds">Duration in seconds to simulate voting</param>
    Public Sub SimulateVoting(durationSeconds As Integer)
        Dim random As New Random()
        Dim endTime As DateTime = DateTime.Now.AddSeconds(durationSeconds)

        While DateTime.Now < endTime AndAlso _isVotingActive
            ' Each vote goes through IncrementVote, which takes the lock and drops votes once
            ' voting stops.
            ' The player is picked under the lock too, and with no players left the simulation ends.
            SyncLock _lock
                If _players.Count = 0 Then Exit While
                Dim playerIndex As Integer = random.Next(_players.Count)
                IncrementVote(_players(playerIndex))
            End SyncLock
            ' Sleeps 50 to 199 ms, since the upper bound of Next is exclusive.
            Thread.Sleep(random.Next(50, 200))
        End While
    End Sub

    ''' <summary>
    ''' Exports the current voting results to a CSV file
    ''' </summary>
    ''' <param name="filePath">The path to save the CSV file</param>
    Public Sub ExportResultsToCsv(filePath As String)
        SyncLock _lock
            ' False overwrites an existing file. The write happens while _lock is held, so voting
            ' threads wait for it.
            Using writer As New StreamWriter(filePath, False)
                writer.WriteLine("Player,Votes,Percentage")
                For Each player In _players
                    Dim votes As Integer = _votes(player)
                    Dim percentage As Double = If(_totalVotes > 0, (votes / _totalVotes) * 100, 0.0)
                    writer.WriteLine($"{player},{votes},{percentage:F2}")
                Next
                ' The total row always states 100 in the percentage column.
                writer.WriteLine($"Total Votes,{_totalVotes},100")
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resets all votes and restarts voting
    ''' </summary>
    Public Sub ResetAndRestartVoting()
        ' StartVoting resets again itself, so VotesUpdated is raised twice in this sequence.
        StopVoting()
        ResetVotes()
        StartVoting()
    End Sub

    ''' <summary>
    ''' Manually sets the vote count for a specific player
    ''' </summary>
    ''' <param name="playerName">The name of the player to set votes for</param>
    ''' <param name="votes">The vote count to set</param>
    Public Sub SetPlayerVotes(playerName As String, votes As Integer)
        If String.IsNullOrEmpty(playerName) Then
            Throw New ArgumentNullException(NameOf(playerName))
        End If
        If votes < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(votes), "Votes cannot be negative.")
        End If

        SyncLock _lock
            If Not _votes.ContainsKey(playerName) Then
                Throw New ArgumentException("Player not found.")
            End If

            Dim oldVotes As Integer = _votes(playerName)
            _votes(playerName) = votes
            ' The total moves by the difference: with a total of 10, setting a player from 4 to 7
            ' gives 13.
            _totalVotes = _totalVotes - oldVotes + votes
            _lastUpdateTime = DateTime.UtcNow
            UpdateLeadingPlayer()
            OnVotesUpdated()
        End SyncLock
    End Sub
#End Region

#Region "Vote Retrieval Methods"
    ''' <summary>
    ''' Gets the total number of votes cast
    ''' </summary>
    ''' <returns>Total votes</returns>
    Public Function GetTotalVotes() As Integer
        SyncLock _lock
            Return _totalVotes
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the vote count for a specific player
    ''' </summary>
    ''' <param name="playerName">The player to get votes for</param>
    ''' <returns>Vote count</returns>
    Public Function GetPlayerVotes(playerName As String) As Integer
        If String.IsNullOrEmpty(playerName) Then
            Throw New ArgumentNullException(NameOf(playerName))
        End If

        SyncLock _lock
            If _votes.ContainsKey(playerName) Then
                Return _votes(playerName)
            Else
                ' An unknown player returns 0, the same as a known player with no votes;
                ' IsPlayerInVoting tells them apart.
                Return 0
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the name of the player with the most votes
    ''' </summary>
    ''' <returns>Name of the leading player</returns>
    Public Function GetMaxVotesPlayer() As String
        SyncLock _lock
            Return _maxVotesPlayer
        End SyncLock
    End Function

    ''' <summary>
    ''' Checks if voting is currently active
    ''' </summary>
    ''' <returns>True if voting is active, false otherwise</returns>
    Public Function IsVotingActive() As Boolean
        SyncLock _lock
            Return _isVotingActive
        End SyncLock
    End Function

    ''' <summary>
    ''' Calculates the percentage of total votes for a specific player
    ''' </summary>
    ''' <param name="playerName">The name of the player to calculate percentage for</param>
    ''' <returns>Percentage of total votes (0 if no votes or player not found)</returns>
    Public Function CalculatePercentage(playerName As String) As Double
        If String.IsNullOrEmpty(playerName) Then
            Throw New ArgumentNullException(NameOf(playerName))
        End If

        SyncLock _lock
            If _votes.ContainsKey(playerName) AndAlso _totalVotes > 0 Then
                Return (_votes(playerName) / _totalVotes) * 100
            End If
            Return 0.0
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the vote counts sorted in descending order
    ''' </summary>
    ''' <returns>List of key-value pairs representing players and their votes, sorted by votes descending</returns>
    Public Function GetSortedVotes() As List(Of KeyValuePair(Of String, Integer))
        SyncLock _lock
            ' ToList materializes inside the lock; a lazy query would read _votes after the lock
            ' is released.
            Return _votes.OrderByDescending(Function(vote) vote.Value).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Checks if a player is in the current voting
    ''' </summary>
    ''' <param name="playerName">The name of the player to check</param>
    ''' <returns>True if the player is in the voting, False otherwise</returns>
    Public Function IsPlayerInVoting(playerName As String) As Boolean
        If String.IsNullOrEmpty(playerName) Then
            ' Returns False instead of throwing, unlike the other name checks.
            Return False
        End If

        SyncLock _lock
            Return _votes.ContainsKey(playerName)
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the last update time of the votes
    ''' </summary>
    ''' <returns>DateTime of the last vote update</returns>
    Public Function GetLastUpdateTime() As DateTime
        SyncLock _lock
            Return _lastUpdateTime
        End SyncLock
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Updates the current leading player based on vote counts
    ''' </summary>
    Private Sub UpdateLeadingPlayer()
        Dim maxVotes As Integer = -1
        Dim leadingPlayer As String = String.Empty

        ' Strict > keeps the first of tied players in dictionary enumeration order. Starting at -1
        ' makes the first entry the leader even at zero votes, and an empty dictionary leaves an
        ' empty string.
        For Each kvp In _votes
            If kvp.Value > maxVotes Then
                maxVotes = kvp.Value
                leadingPlayer = kvp.Key
            End If
        Next

        _maxVotesPlayer = leadingPlayer
    End Sub

    ''' <summary>
    ''' Raises the VotesUpdated event with the current leader, their votes and the total votes
    ''' </summary>
    Private Sub OnVotesUpdated()
        ' Runs inside the caller's SyncLock, so handlers execute while _lock is held. A handler
        ' may call back into this class on the same thread because Monitor is reentrant, but
        ' waiting on another thread that needs _lock would block. With no leader (empty string)
        ' the reported vote count is 0.
        RaiseEvent VotesUpdated(_maxVotesPlayer, If(_votes.ContainsKey(_maxVotesPlayer), _votes(_maxVotesPlayer), 0), _totalVotes)
    End Sub
#End Region
    ''' <summary>
    ''' Generates a sequence of KeyValuePairs representing the top players and their votes, sorted descending
    ''' </summary>
    ''' <param name="maxCount">Maximum number of players to include</param>
    ''' <returns>IEnumerable of KeyValuePair with player names and vote counts</returns>
    Public Iterator Function GenerateVoteStream(maxCount As Integer) As IEnumerable(Of KeyValuePair(Of String, Integer))
        ' Iterator bodies run only as the caller enumerates, so the sorted copy is taken under
        ' _lock when enumeration starts. A maxCount of zero or less yields nothing.
        Dim sorted = From entry In _votes Order By entry.Value Descending Select entry
        SyncLock _lock
            sorted = sorted.ToList()
        End SyncLock
        Dim index As Integer = 0
        For Each kvp In sorted
            If index >= maxCount Then Exit For
            Yield kvp
            index += 1
        Next
    End Function

    ''' <summary>
    ''' Increments the vote count for a specific player if voting is active, asynchronously with cancellation support
    ''' </summary>
    ''' <param name="playerName">The name of the player to vote for</param>
    ''' <param name="cancellationToken">Cancellation token to stop the operation</param>
    Public Sub IncrementVoteAsync(playerName As String, Optional cancellationToken As CancellationToken = Nothing)
        If String.IsNullOrWhiteSpace(playerName) Then
            Throw New ArgumentException("Player name cannot be empty.", NameOf(playerName))
        End If

        Task.Run(Sub()
                     ' Checked before taking the lock; Task.Run also skips the delegate if the
                     ' token is already canceled. The method returns before the vote is applied,
                     ' and the task is not exposed, so separate calls may apply in any order.
                     If cancellationToken.IsCancellationRequested Then Return
                     SyncLock _lock
                         If _isVotingActive AndAlso _votes.ContainsKey(playerName) Then
                             _votes(playerName) += 1
                             _totalVotes += 1
                             _lastUpdateTime = DateTime.UtcNow
                             UpdateMaxVotesPlayer()
                             OnVotesUpdated()
                         End If
                     End SyncLock
                 End Sub, cancellationToken)
    End Sub

    ''' <summary>
    ''' Calculates the Shannon entropy of the current vote distribution
    ''' </summary>
    ''' <returns>Entropy value representing vote distribution uncertainty</returns>
    Public Function CalculateVoteEntropy() As Double
        SyncLock _lock
            If _totalVotes = 0 Then Return 0.0
            Dim entropy As Double = 0.0
            For Each voteCount In _votes.Values
                If voteCount > 0 Then
                    Dim probability As Double = voteCount / _totalVotes
                    ' Zero counts are skipped, since Log(0) is negative infinity and 0 times that
                    ' is NaN. Two players at 2 votes each give 1 bit, and n equal players give
                    ' log2 n.
                    entropy -= probability * Math.Log(probability, 2)
                End If
            Next
            Return entropy
        End SyncLock
    End Function

    ''' <summary>
    ''' Updates multiple player votes atomically in a transaction
    ''' </summary>
    ''' <param name="voteUpdates">Dictionary of player names and new vote counts</param>
    ''' <exception cref="ArgumentNullException">Thrown if voteUpdates is null</exception>
    ''' <exception cref="ArgumentException">Thrown if any update is invalid</exception>
    Public Sub UpdateVotesTransaction(voteUpdates As Dictionary(Of String, Integer))
        If voteUpdates Is Nothing Then Throw New ArgumentNullException(NameOf(voteUpdates))

        SyncLock _lock
            ' The copy is taken before any change. Any exception in the loop or from a
            ' VotesUpdated handler swaps _votes back to it and restores the total and the leader,
            ' so a rejected entry leaves no earlier entry applied.
            Dim originalVotes As New Dictionary(Of String, Integer)(_votes)
            Dim originalTotal As Integer = _totalVotes

            Try
                For Each update In voteUpdates
                    If Not _votes.ContainsKey(update.Key) OrElse update.Value < 0 Then
                        Throw New ArgumentException($"Invalid player or negative votes: {update.Key}")
                    End If
                    ' The total moves by the difference: with a total of 10, setting a player from
                    ' 4 to 6 gives 12.
                    _totalVotes = _totalVotes - _votes(update.Key) + update.Value
                    _votes(update.Key) = update.Value
                Next

                UpdateMaxVotesPlayer()
                _lastUpdateTime = DateTime.UtcNow
                OnVotesUpdated()
            Catch ex As Exception
                ' Rollback on failure
                _votes = originalVotes
                _totalVotes = originalTotal
                UpdateMaxVotesPlayer()
                Throw
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Generates a summary report of the current voting progress
    ''' </summary>
    ''' <returns>String containing voting progress details</returns>
    Public Function GetVotingProgressReport() As String
        Dim report As New StringBuilder()
        SyncLock _lock
            report.AppendLine("Voting Progress Report:")
            For Each player In _players
                Dim votes As Integer = _votes(player)
                Dim percent As Double = If(_totalVotes > 0, (votes / _totalVotes) * 100, 0.0)
                ' Invariant culture fixes the decimal point. F1 gives one decimal, so 1 vote of 3
                ' shows 33.3%. Lines end with vbCrLf, and the last line has none.
                report.AppendFormat(CultureInfo.InvariantCulture, "{0}: {1} votes ({2:F1}%)" & vbCrLf, player, votes, percent)
            Next
            report.AppendFormat(CultureInfo.InvariantCulture, "Total Votes: {0}" & vbCrLf, _totalVotes)
            report.AppendFormat("Leader: {0}" & vbCrLf, _maxVotesPlayer)
            report.AppendFormat("Last Updated: {0:yyyy-MM-dd HH:mm:ss} UTC", _lastUpdateTime)
        End SyncLock
        Return report.ToString()
    End Function

    ''' <summary>
    ''' Resets all votes on a worker task and waits for it to finish
    ''' </summary>
    Public Sub ResetVotesAsync()
        ' The caller blocks until the worker finishes. Must not be called from a thread holding
        ' _lock, since the worker would wait for the lock while this thread waits on the worker.
        ' An exception from a VotesUpdated handler ends the wait and reaches the caller, wrapped
        ' in an AggregateException.
        Dim tcs As New TaskCompletionSource(Of Boolean)()
        Task.Run(Sub()
                     Try
                         SyncLock _lock
                             For Each player In _votes.Keys.ToList()
                                 _votes(player) = 0
                             Next
                             _totalVotes = 0
                             _maxVotesPlayer = String.Empty
                             _lastUpdateTime = DateTime.UtcNow
                             OnVotesUpdated()
                         End SyncLock
                         tcs.SetResult(True)
                     Catch ex As Exception
                         tcs.SetException(ex)
                     End Try
                 End Sub)
        tcs.Task.Wait()
    End Sub

    ''' <summary>
    ''' Gets all players with more than the specified vote count
    ''' </summary>
    ''' <param name="minVotes">Vote count that must be exceeded</param>
    ''' <returns>List of player names above the vote threshold</returns>
    Public Function GetPlayersWithMinVotes(minVotes As Integer) As List(Of String)
        SyncLock _lock
            ' Strictly greater, so minVotes 0 returns players with at least one vote.
            Return _votes.Where(Function(kvp) kvp.Value > minVotes).Select(Function(kvp) kvp.Key).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Collects the current voting state as log entries on a worker task and appends them to the log file
    ''' </summary>
    ''' <param name="logFilePath">Path to the log file</param>
    Public Sub LogVotingStateAsync(logFilePath As String)
        If String.IsNullOrWhiteSpace(logFilePath) Then Throw New ArgumentException("Log file path cannot be empty.", NameOf(logFilePath))

        Task.Run(Sub()
                     Try
                         Dim logEntries As New List(Of String)
                         SyncLock _lock
                             ' The "O" format gives a round-trip ISO 8601 timestamp.
                             logEntries.Add($"Log Timestamp: {DateTime.UtcNow:O}")
                             For Each kvp In _votes
                                 logEntries.Add($"{kvp.Key},{kvp.Value}")
                             Next
                             logEntries.Add($"Total Votes,{_totalVotes}")
                             logEntries.Add($"Leader,{_maxVotesPlayer}")
                         End SyncLock
                         File.AppendAllLines(logFilePath, logEntries)
                     Catch ex As Exception
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Gets a read-only copy of the current votes
    ''' </summary>
    ''' <returns>Read-only dictionary of player names and vote counts</returns>
    Public Function GetReadOnlyVotes() As IReadOnlyDictionary(Of String, Integer)
        SyncLock _lock
            ' A copy, so later votes do not show in it and changes to it do not reach _votes.
            Return New Dictionary(Of String, Integer)(_votes)
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes a player from the voting and recalculates totals
    ''' </summary>
    ''' <param name="playerName">Name of the player to remove</param>
    Public Sub RemovePlayer(playerName As String)
        If String.IsNullOrWhiteSpace(playerName) Then Throw New ArgumentException("Player name cannot be empty.", NameOf(playerName))

        SyncLock _lock
            If _votes.ContainsKey(playerName) Then
                Dim oldVotes As Integer = _votes(playerName)
                _votes.Remove(playerName)
                _players.Remove(playerName)
                ' The leader is recomputed, and removing the last player leaves it empty.
                _totalVotes -= oldVotes
                UpdateMaxVotesPlayer()
                _lastUpdateTime = DateTime.UtcNow
                OnVotesUpdated()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates the leading player by recalculating from current votes
    ''' </summary>
    Private Sub UpdateMaxVotesPlayer()
        If _votes.Count = 0 Then
            _maxVotesPlayer = String.Empty
        Else
            ' Aggregate throws on an empty sequence, hence the Count check above. It keeps x on
            ' ties, so the first tied entry wins, the same rule as RecalculateLeadingPlayer.
            Dim max = _votes.Aggregate(Function(x, y) If(y.Value > x.Value, y, x))
            _maxVotesPlayer = max.Key
        End If
    End Sub

    ''' <summary>
    ''' Calculates the median vote count across all players
    ''' </summary>
    ''' <returns>Median vote count</returns>
    Public Function GetMedianVotes() As Double
        SyncLock _lock
            Dim voteCounts = _votes.Values.OrderBy(Function(x) x).ToList()
            Dim count = voteCounts.Count
            If count = 0 Then Return 0.0
            If count Mod 2 = 1 Then
                ' Sorted counts 2,5,9 give 5, and 1,3,4,8 give (3+4)/2 = 3.5. No players gives 0.
                Return voteCounts(count \ 2)
            Else
                Return (voteCounts(count \ 2 - 1) + voteCounts(count \ 2)) / 2.0
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Increments the vote count for a specific player with a given weight if voting is active
    ''' </summary>
    ''' <param name="playerName">The name of the player to vote for</param>
    ''' <param name="weight">The weight to apply to the vote (positive value)</param>
    Public Sub WeightedVote(playerName As String, weight As Double)
        If String.IsNullOrWhiteSpace(playerName) Then
            Throw New ArgumentException("Player name required", NameOf(playerName))
        End If
        If weight <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(weight), "Weight must be positive")
        End If

        SyncLock _lock
            If _isVotingActive AndAlso _votes.ContainsKey(playerName) Then
                ' CInt rounds to nearest, with halves to even. Weight 2.5 adds 2, 3.5 adds 4, and
                ' 0.4 adds 0 but still raises the event. A weight beyond Integer.MaxValue throws
                ' OverflowException.
                Dim voteIncrement As Integer = CInt(weight)
                _votes(playerName) += voteIncrement
                _totalVotes += voteIncrement
                _lastUpdateTime = DateTime.UtcNow
                RecalculateLeadingPlayer()
                OnVotesUpdated()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gets the ranks of players based on their votes (highest votes get rank 1)
    ''' </summary>
    ''' <returns>Dictionary mapping player names to their vote rank</returns>
    Public Function GetPlayerRanks() As Dictionary(Of String, Integer)
        SyncLock _lock
            Dim sortedVotes = _votes.OrderByDescending(Function(x) x.Value).ToList()
            Dim ranks As New Dictionary(Of String, Integer)
            Dim currentRank As Integer = 1
            For Each kvp In sortedVotes
                ' Tied players get consecutive distinct ranks, not shared ones: counts 5,5,2 rank
                ' 1,2,3. OrderByDescending is stable, so ties keep dictionary order.
                ranks(kvp.Key) = currentRank
                currentRank += 1
            Next
            Return ranks
        End SyncLock
    End Function

    ''' <summary>
    ''' Resets votes and logs the action to a file
    ''' </summary>
    ''' <param name="logFilePath">Path to the log file for recording the reset</param>
    Public Sub ResetVotesWithLogging(logFilePath As String)
        SyncLock _lock
            For Each player In _votes.Keys.ToList()
                _votes(player) = 0
            Next
            _totalVotes = 0
            _maxVotesPlayer = String.Empty
            _lastUpdateTime = DateTime.UtcNow
            OnVotesUpdated()
        End SyncLock

        ' The log write happens after the lock is released, so file I/O does not hold up voting. A
        ' failed write is caught and the reset stays in place.
        Try
            Dim logEntry As String = $"Votes reset at {_lastUpdateTime:yyyy-MM-dd HH:mm:ss} UTC"
            File.AppendAllText(logFilePath, logEntry & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Generates a JSON-formatted string of the current voting state
    ''' </summary>
    ''' <returns>JSON string representing votes, total votes, and leader</returns>
    Public Function GenerateJsonOutput() As String
        Dim jsonBuilder As New StringBuilder()
        SyncLock _lock
            jsonBuilder.Append("{""votes"":[")
            Dim first As Boolean = True
            For Each kvp In _votes
                If Not first Then jsonBuilder.Append(",")
                ' Backslashes are doubled before quotes are escaped. In the reverse order, the
                ' backslash added before each quote would itself be doubled. Example: a"b becomes
                ' a\"b. Doubled braces in the format string are literal braces.
                jsonBuilder.AppendFormat("{{""player"":""{0}"",""count"":{1}}}", kvp.Key.Replace("\", "\\").Replace("""", "\"""), kvp.Value)
                first = False
            Next
            jsonBuilder.Append("],")
            jsonBuilder.AppendFormat("""totalVotes"":{0},", _totalVotes)
            jsonBuilder.AppendFormat("""leader"":""{0}""", _maxVotesPlayer.Replace("\", "\\").Replace("""", "\"""))
            jsonBuilder.Append("}")
        End SyncLock
        Return jsonBuilder.ToString()
    End Function

    ''' <summary>
    ''' Decrements the vote count for specified players by a given value, ensuring votes don’t go below zero
    ''' </summary>
    ''' <param name="playersToDecrement">Collection of player names to decrement</param>
    ''' <param name="decrementValue">Amount to decrement each player's votes by</param>
    Public Sub DecrementVotes(playersToDecrement As IEnumerable(Of String), decrementValue As Integer)
        If decrementValue <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(decrementValue), "Decrement must be positive")
        End If
        If playersToDecrement Is Nothing Then
            Throw New ArgumentNullException(NameOf(playersToDecrement))
        End If

        SyncLock _lock
            Dim updated As Boolean = False
            For Each player In playersToDecrement
                If _votes.ContainsKey(player) Then
                    ' Clamped at zero, and the total drops only by what was removed: 3 votes minus
                    ' 5 leaves 0 and lowers the total by 3. A name listed twice is decremented
                    ' twice.
                    Dim newVotes As Integer = Math.Max(0, _votes(player) - decrementValue)
                    If newVotes <> _votes(player) Then
                        _totalVotes -= (_votes(player) - newVotes)
                        _votes(player) = newVotes
                        updated = True
                    End If
                End If
            Next

            ' The event fires only if some count actually changed.
            If updated Then
                _lastUpdateTime = DateTime.UtcNow
                RecalculateLeadingPlayer()
                OnVotesUpdated()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Exports the current voting results to an XML file
    ''' </summary>
    ''' <param name="filePath">Path to save the XML file</param>
    Public Sub ExportResultsToXml(filePath As String)
        Dim settings As New XmlWriterSettings() With {
            .Indent = True,
            .Encoding = Encoding.UTF8
        }

        Using writer As XmlWriter = XmlWriter.Create(filePath, settings)
            ' The file is created before the lock is taken. Players are written in _votes order,
            ' and XmlWriter escapes markup characters in names.
            SyncLock _lock
                writer.WriteStartDocument()
                writer.WriteStartElement("VotingResults")
                writer.WriteElementString("TotalVotes", _totalVotes.ToString())
                writer.WriteElementString("Leader", _maxVotesPlayer)
                writer.WriteStartElement("Players")
                For Each kvp In _votes
                    writer.WriteStartElement("Player")
                    writer.WriteElementString("Name", kvp.Key)
                    writer.WriteElementString("Votes", kvp.Value.ToString())
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                writer.WriteEndElement()
                writer.WriteEndDocument()
            End SyncLock
        End Using
    End Sub

#Region "Advanced Statistical and Vote Management Methods"
    ''' <summary>
    ''' Calculates the standard deviation of vote counts across all players
    ''' </summary>
    ''' <returns>Standard deviation of vote counts</returns>
    Public Function GetVoteStandardDeviation() As Double
        SyncLock _lock
            If _votes.Count = 0 Then Return 0.0
            Dim mean As Double = _votes.Values.Average()
            ' Population variance, dividing by n: counts 2 and 4 give mean 3, variance 1 and
            ' deviation 1.
            Dim variance As Double = _votes.Values.Select(Function(v) (v - mean) * (v - mean)).Average()
            Return Math.Sqrt(variance)
        End SyncLock
    End Function

    ''' <summary>
    ''' Ensures a player exists in the voting system, adding them with zero votes if not present
    ''' </summary>
    ''' <param name="playerName">Name of the player to ensure in the system</param>
    Public Sub EnsurePlayerExists(playerName As String)
        If String.IsNullOrWhiteSpace(playerName) Then
            Throw New ArgumentException("Player name cannot be empty.", NameOf(playerName))
        End If

        SyncLock _lock
            ' An existing name is left as is and no event is raised.
            If Not _votes.ContainsKey(playerName) Then
                _votes.Add(playerName, 0)
                _players.Add(playerName)
                _lastUpdateTime = DateTime.UtcNow
                OnVotesUpdated()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recalculates the leading player as the first player with the highest vote count
    ''' </summary>
    Private Sub RecalculateLeadingPlayer()
        Dim leadingPlayer As String = String.Empty
        Dim maxVotes As Integer = -1

        ' Same tie rule as UpdateLeadingPlayer: strict > keeps the earliest tied entry, and an
        ' empty dictionary leaves an empty string.
        For Each kvp In _votes
            If kvp.Value > maxVotes Then
                maxVotes = kvp.Value
                leadingPlayer = kvp.Key
            End If
        Next

        _maxVotesPlayer = leadingPlayer
    End Sub

    ''' <summary>
    ''' Gets all players whose vote count lies within the given range (inclusive)
    ''' </summary>
    ''' <param name="minVotes">Lowest vote count to include</param>
    ''' <param name="maxVotes">Highest vote count to include</param>
    ''' <returns>List of player names within the range</returns>
    Public Function GetPlayersInVoteRange(minVotes As Integer, maxVotes As Integer) As List(Of String)
        SyncLock _lock
            ' Inclusive at both ends; a minVotes above maxVotes gives an empty list.
            Dim matching As IEnumerable(Of String) = _votes.Where(Function(kvp) kvp.Value >= minVotes AndAlso kvp.Value <= maxVotes).Select(Function(kvp) kvp.Key)
            Return matching.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Increments vote count by 1 if voting is active and the player exists, with retry logic
    ''' </summary>
    ''' <param name="playerName">Name of the player to vote for</param>
    ''' <param name="maxRetries">Maximum number of attempts</param>
    Public Sub VoteWithRetry(playerName As String, maxRetries As Integer)
        If String.IsNullOrWhiteSpace(playerName) Then
            Throw New ArgumentException("Player name required", NameOf(playerName))
        End If

        Dim delay As Integer = 50
        For attempt As Integer = 0 To maxRetries - 1
            Try
                SyncLock _lock
                    ' Another attempt follows only when voting is inactive or the player is
                    ' missing. Delays double as 50, 100, 200 ms, and a sleep also
                    ' follows the last failed attempt. A maxRetries of 0 or less makes no attempt.
                    If _isVotingActive AndAlso _votes.ContainsKey(playerName) Then
                        _votes(playerName) += 1
                        _totalVotes += 1
                        _lastUpdateTime = DateTime.UtcNow
                        UpdateMaxVotesPlayer()
                        OnVotesUpdated()
                        ' Return inside SyncLock releases the lock.
                        Return
                    End If
                End SyncLock
            Catch ex As Exception
                ' Only a VotesUpdated handler throws here, after the vote is counted, so another
                ' attempt would count it again.
                Throw
            End Try
            ' The sleep is outside the lock, so other threads can vote during the backoff.
            Thread.Sleep(delay)
            delay *= 2 ' Exponential backoff
        Next
    End Sub

    ''' <summary>
    ''' Groups players into buckets based on their vote counts, dividing votes into ranges of a specified bucket size
    ''' </summary>
    ''' <param name="bucketSize">Size of each vote range bucket</param>
    ''' <returns>Dictionary mapping bucket ranges (as strings) to player counts</returns>
    Public Function BucketVotes(bucketSize As Integer) As Dictionary(Of String, Integer)
        If bucketSize <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(bucketSize), "Bucket size must be positive")
        End If

        SyncLock _lock
            Dim buckets As New Dictionary(Of String, Integer)
            For Each kvp In _votes
                ' Integer division drops the remainder: size 10 and 27 votes give key 20 and range
                ' "20 - 29". Only ranges holding at least one player appear.
                Dim bucketKey As Integer = (kvp.Value \ bucketSize) * bucketSize
                Dim rangeName As String = $"{bucketKey} - {bucketKey + bucketSize - 1}"
                If buckets.ContainsKey(rangeName) Then
                    buckets(rangeName) += 1
                Else
                    buckets(rangeName) = 1
                End If
            Next
            Return buckets
        End SyncLock
    End Function

    ''' <summary>
    ''' Swaps the vote counts between two players if both exist
    ''' </summary>
    ''' <param name="player1">First player’s name</param>
    ''' <param name="player2">Second player’s name</param>
    Public Sub SwapVotes(player1 As String, player2 As String)
        If String.IsNullOrWhiteSpace(player1) OrElse String.IsNullOrWhiteSpace(player2) Then
            Throw New ArgumentException("Player names cannot be empty")
        End If

        SyncLock _lock
            ' The total is unchanged. Unknown players make this a silent no-op, unlike
            ' SwitchVotesWithRollback, which throws.
            If _votes.ContainsKey(player1) AndAlso _votes.ContainsKey(player2) Then
                Dim tempVotes As Integer = _votes(player1)
                _votes(player1) = _votes(player2)
                _votes(player2) = tempVotes
                _lastUpdateTime = DateTime.UtcNow
                UpdateMaxVotesPlayer()
                OnVotesUpdated()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Compares the vote counts of two players and returns a descriptive string
    ''' </summary>
    ''' <param name="player1">First player’s name</param>
    ''' <param name="player2">Second player’s name</param>
    ''' <returns>String comparing the vote counts of the two players</returns>
    Public Function GetPlayerVoteComparison(player1 As String, player2 As String) As String
        SyncLock _lock
            ' Unknown names count as 0; a Nothing name makes ContainsKey throw
            ' ArgumentNullException.
            Dim votes1 As Integer = If(_votes.ContainsKey(player1), _votes(player1), 0)
            Dim votes2 As Integer = If(_votes.ContainsKey(player2), _votes(player2), 0)
            Dim difference As Integer = Math.Abs(votes1 - votes2)
            Return $"{player1} has {votes1} votes, {player2} has {votes2} votes. Difference: {difference}"
        End SyncLock
    End Function

    ''' <summary>
    ''' Sets up a timer to automatically stop voting after a specified duration
    ''' </summary>
    ''' <param name="duration">Time span after which voting stops</param>
    Public Sub StopVotingAfterTimeout(duration As TimeSpan)
        If duration.TotalMilliseconds <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(duration), "Duration must be positive")
        End If

        ' Replacing the timer discards the earlier deadline, so only the latest call stops voting.
        If _votingStopTimer IsNot Nothing Then
            _votingStopTimer.Dispose()
        End If

        ' A one-shot timer, since the period is Infinite. CInt of the milliseconds throws
        ' OverflowException past Integer.MaxValue ms, about 24.8 days.
        _votingStopTimer = New Threading.Timer(AddressOf VotingStopTimerCallback, Nothing, CInt(duration.TotalMilliseconds), Threading.Timeout.Infinite)
    End Sub

    Private _votingStopTimer As Threading.Timer = Nothing

    Private Sub VotingStopTimerCallback(state As Object)
        ' Runs on a thread pool thread.
        StopVoting()
        _votingStopTimer.Dispose()
        _votingStopTimer = Nothing
    End Sub

    ''' <summary>
    ''' Gets the proportion of votes each player has as a formatted percentage string
    ''' </summary>
    ''' <returns>Dictionary mapping player names to their vote share as a percentage string</returns>
    Public Function GetVoteProportions() As Dictionary(Of String, String)
        SyncLock _lock
            Dim proportions As New Dictionary(Of String, String)
            Dim culture As CultureInfo = CultureInfo.CurrentCulture
            For Each kvp In _votes
                Dim percent As Double = If(_totalVotes > 0, (kvp.Value / _totalVotes) * 100, 0.0)
                ' The current culture decides the decimal separator: 12.5 may become "12.50%" or
                ' "12,50%".
                proportions(kvp.Key) = percent.ToString("F2", culture) & "%"
            Next
            Return proportions
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes all players with zero votes from the system
    ''' </summary>
    Public Sub RemoveZeroVotePlayers()
        SyncLock _lock
            ' Names are collected first because removing from a Dictionary while enumerating it
            ' throws. The event is raised even if no one was removed.
            Dim zeroVotePlayers As List(Of String) = _votes.Where(Function(kvp) kvp.Value = 0).Select(Function(kvp) kvp.Key).ToList()
            For Each player In zeroVotePlayers
                _votes.Remove(player)
                _players.Remove(player)
            Next
            _lastUpdateTime = DateTime.UtcNow
            UpdateMaxVotesPlayer()
            OnVotesUpdated()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gets the distribution of votes by first letter of player names
    ''' </summary>
    ''' <returns>Dictionary mapping first letters to total votes for players with those letters</returns>
    Public Function GetVoteDistributionByLetter() As Dictionary(Of Char, Integer)
        SyncLock _lock
            ' Upper-casing merges a and A into one key. kvp.Key(0) needs a non-empty name;
            ' EnsurePlayerExists rejects empty and whitespace names.
            Return _votes.GroupBy(Function(kvp) Char.ToUpperInvariant(kvp.Key(0))) _
            .ToDictionary(Function(g) g.Key, Function(g) g.Sum(Function(kvp) kvp.Value))
        End SyncLock
    End Function

    ''' <summary>
    ''' Processes vote updates from a CSV string
    ''' </summary>
    ''' <param name="csvData">CSV string with player names and vote counts, one "Player,Votes" pair per line</param>
    Public Sub ProcessVoteCsvInput(csvData As String)
        If String.IsNullOrWhiteSpace(csvData) Then
            Throw New ArgumentException("CSV data cannot be empty", NameOf(csvData))
        End If

        ' Splits only on Environment.NewLine ("\r\n" on Windows), so text with bare "\n" breaks
        ' stays one line.
        Dim lines As String() = csvData.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        SyncLock _lock
            For Each line As String In lines
                Dim parts As String() = line.Split(","c)
                ' Lines without exactly one comma, with a non-numeric or negative count, or naming
                ' an unknown player are skipped without error. "P1, 5" sets P1 to 5; TryParse
                ' follows the current culture.
                If parts.Length = 2 Then
                    Dim player As String = parts(0).Trim()
                    Dim votesStr As String = parts(1).Trim()
                    Dim votes As Integer
                    If Integer.TryParse(votesStr, votes) AndAlso votes >= 0 AndAlso _votes.ContainsKey(player) Then
                        Dim oldVotes As Integer = _votes(player)
                        _votes(player) = votes
                        _totalVotes = _totalVotes - oldVotes + votes
                    End If
                End If
            Next
            ' Raised even when no line changed anything.
            _lastUpdateTime = DateTime.UtcNow
            UpdateMaxVotesPlayer()
            OnVotesUpdated()
        End SyncLock
    End Sub

#End Region

#Region "Advanced Voting Analysis and Management Methods"
    ''' <summary>
    ''' Generates a snapshot sequence of KeyValuePairs representing players and their votes, sorted ascending
    ''' </summary>
    ''' <returns>IEnumerable of KeyValuePair with player names and vote counts</returns>
    Public Iterator Function GenerateVoteStream() As IEnumerable(Of KeyValuePair(Of String, Integer))
        Dim localVotes As New List(Of KeyValuePair(Of String, Integer))()
        ' Runs on the first MoveNext, not at the call. Only the copy is made under the lock;
        ' sorting and yielding use the copy. List.Sort is unstable, so tied players may come out
        ' in either order.
        SyncLock _lock
            localVotes.AddRange(_votes)
        End SyncLock
        localVotes.Sort(Function(x, y) x.Value.CompareTo(y.Value))
        For Each kvp In localVotes
            Yield kvp
        Next
    End Function

    ''' <summary>
    ''' Adds one vote for each listed player in parallel if voting is active, then updates the totals
    ''' </summary>
    ''' <param name="players">Names of the players to vote for</param>
    Public Sub AddVotesInParallel(players As IEnumerable(Of String))
        If players Is Nothing Then
            Throw New ArgumentNullException(NameOf(players))
        End If

        Dim addedVotes As Integer = 0
        Dim votesPerPlayer As New Dictionary(Of String, Integer)
        Parallel.ForEach(players, Sub(player)
                                      SyncLock _lock
                                          If _isVotingActive AndAlso _votes.ContainsKey(player) Then
                                              _votes(player) += 1
                                              ' addedVotes and votesPerPlayer are only touched
                                              ' under _lock, so plain variables suffice across
                                              ' parallel iterations.
                                              addedVotes += 1
                                              If votesPerPlayer.ContainsKey(player) Then
                                                  votesPerPlayer(player) += 1
                                              Else
                                                  votesPerPlayer(player) = 1
                                              End If
                                          End If
                                      End SyncLock
                                  End Sub)

        ' Until this block runs, per-player counts already include the new votes but _totalVotes
        ' does not. A name listed twice gets two votes.
        SyncLock _lock
            _totalVotes += addedVotes
            _lastUpdateTime = DateTime.UtcNow
            UpdateMaxVotesPlayer()
            OnVotesUpdated()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calculates a win probability for each player relative to the current leader's votes
    ''' </summary>
    ''' <returns>Dictionary mapping player names to their win probability (0 to 1)</returns>
    Public Function CalculateWinProbabilities() As Dictionary(Of String, Double)
        SyncLock _lock
            Dim probabilities As New Dictionary(Of String, Double)
            ' This is a ratio to the leader's count, not a true probability. With the leader at 8
            ' votes, a player at 2 gets 0.25 and the leader 1.0. With no leader, or a leader at
            ' zero, the divisor is 1.
            Dim maxVotes As Integer = If(_votes.ContainsKey(_maxVotesPlayer), _votes(_maxVotesPlayer), 1)
            If maxVotes = 0 Then maxVotes = 1 ' Avoid division by zero
            For Each kvp In _votes
                probabilities(kvp.Key) = kvp.Value / maxVotes
            Next
            Return probabilities
        End SyncLock
    End Function

    ''' <summary>
    ''' Adds one vote for a player if voting is active and they’re not the current leader
    ''' </summary>
    ''' <param name="playerName">Name of the player to vote for</param>
    Public Sub AddWeightedVoteExcludingLeader(playerName As String)
        If String.IsNullOrWhiteSpace(playerName) Then
            Throw New ArgumentException("Player name required", NameOf(playerName))
        End If

        SyncLock _lock
            ' The leader cannot receive votes here. On a tie only the first tied player in
            ' dictionary order is the leader, so the others can still overtake.
            If _isVotingActive AndAlso _votes.ContainsKey(playerName) AndAlso playerName <> _maxVotesPlayer Then
                _votes(playerName) += 1
                _totalVotes += 1
                _lastUpdateTime = DateTime.UtcNow
                UpdateMaxVotesPlayer()
                OnVotesUpdated()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calculates the skewness of vote counts, measuring the asymmetry of the distribution
    ''' </summary>
    ''' <returns>Skewness value</returns>
    Public Function GetVoteSkewness() As Double
        SyncLock _lock
            Dim n As Integer = _votes.Count
            ' Fewer than three players, or all-equal counts below, give 0.
            If n < 3 Then Return 0.0
            Dim mean As Double = _votes.Values.Average()
            Dim stdDev As Double = GetVoteStandardDeviation()
            If stdDev = 0 Then Return 0.0
            ' Population skewness over the population standard deviation; GetVoteStandardDeviation
            ' re-enters _lock. Counts 1,1,4 give mean 2 and deviation √2 ≈ 1.414. The cube sum is
            ' 6, 6/3 = 2, and 2/2.828 ≈ 0.71.
            Dim sum3 As Double = _votes.Values.Select(Function(v) Math.Pow(v - mean, 3)).Sum()
            Return (sum3 / n) / Math.Pow(stdDev, 3)
        End SyncLock
    End Function

    ''' <summary>
    ''' Saves the current voting state to a binary file
    ''' </summary>
    ''' <param name="filePath">Path to save the binary file</param>
    Public Sub SaveVotingStateToBinary(filePath As String)
        Try
            ' FileMode.Create truncates an existing file. Any exception is passed on to the caller,
            ' so a state that was not written is never taken as saved.
            Using stream As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                Using writer As New BinaryWriter(stream)
                    ' Layout is an Int32 player count, then each name (length-prefixed string) and
                    ' its Int32 votes in _players order. After that come the Int32 total, the
                    ' leader string, an Int64 from DateTime.ToBinary and the Boolean active flag.
                    ' LoadVotingStateFromBinary reads them in the same order.
                    SyncLock _lock
                        ' Write player count and data
                        writer.Write(_players.Count)
                        For Each player In _players
                            writer.Write(player)
                            writer.Write(_votes(player))
                        Next
                        writer.Write(_totalVotes)
                        writer.Write(_maxVotesPlayer)
                        ' ToBinary keeps the DateTime Kind, so a local or UTC time reloads with
                        ' the same Kind.
                        writer.Write(_lastUpdateTime.ToBinary())
                        writer.Write(_isVotingActive)
                    End SyncLock
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads the voting state from a binary file
    ''' </summary>
    ''' <param name="filePath">Path to the binary file</param>
    ''' <returns>True if loading succeeds, False otherwise</returns>
    Public Function LoadVotingStateFromBinary(filePath As String) As Boolean
        If Not File.Exists(filePath) Then Return False
        ' Everything is read into locals first. A short or malformed file throws before the lock
        ' is taken, so the current state is kept and False is returned. Field order must match
        ' SaveVotingStateToBinary.
        Try
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Using reader As New BinaryReader(stream)
                    Dim playerCount As Integer = reader.ReadInt32()
                    Dim players As New List(Of String)(playerCount)
                    Dim votes As New Dictionary(Of String, Integer)(playerCount)
                    For i As Integer = 1 To playerCount
                        Dim player As String = reader.ReadString()
                        Dim voteCount As Integer = reader.ReadInt32()
                        players.Add(player)
                        ' A name repeated in the file keeps its last count in votes but appears
                        ' twice in players.
                        votes(player) = voteCount
                    Next
                    Dim totalVotes As Integer = reader.ReadInt32()
                    Dim leader As String = reader.ReadString()
                    Dim lastUpdate As Long = reader.ReadInt64()
                    Dim isActive As Boolean = reader.ReadBoolean()

                    SyncLock _lock
                        _players = players
                        _votes = votes
                        _totalVotes = totalVotes
                        _maxVotesPlayer = leader
                        _lastUpdateTime = DateTime.FromBinary(lastUpdate)
                        _isVotingActive = isActive
                        ' Raised under _lock, as on the other update paths, so handlers see the
                        ' loaded state whole.
                        OnVotesUpdated()
                    End SyncLock
                    Return True
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Normalizes vote counts to a target total, scaling all votes proportionally
    ''' </summary>
    ''' <param name="targetTotal">Desired total number of votes after normalization</param>
    Public Sub NormalizeVotes(targetTotal As Integer)
        If targetTotal < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(targetTotal), "Target total must be non-negative")
        End If

        SyncLock _lock
            ' With no votes there is nothing to scale, so state and event are left alone.
            If _totalVotes = 0 Then Return
            Dim scale As Double = targetTotal / _totalVotes
            Dim newTotal As Integer = 0
            Dim newVotes As New Dictionary(Of String, Integer)
            For Each kvp In _votes
                ' CInt rounds to nearest, with halves to even, so the new total can miss the
                ' target. Three players at 1 vote with target 10 give scale 3.33, then 3 each and
                ' a total of 9. _totalVotes holds the sum actually stored.
                Dim newCount As Integer = CInt(kvp.Value * scale)
                newVotes(kvp.Key) = newCount
                newTotal += newCount
            Next
            _votes = newVotes
            _totalVotes = newTotal
            _lastUpdateTime = DateTime.UtcNow
            UpdateMaxVotesPlayer()
            OnVotesUpdated()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gets the formatted vote counts using culture-specific formatting
    ''' </summary>
    ''' <returns>Dictionary mapping player names to their formatted vote count strings</returns>
    Public Function GetFormattedVoteCounts() As Dictionary(Of String, String)
        SyncLock _lock
            Dim culture As CultureInfo = CultureInfo.CurrentCulture
            ' "N0" formats a whole number in the current culture, so the text carries that
            ' culture's group separators.
            Return _votes.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value.ToString("N0", culture))
        End SyncLock
    End Function
    ''' <summary>
    ''' Transfers votes from one player to another if the source player has enough votes
    ''' </summary>
    ''' <param name="fromPlayer">Name of the player to transfer votes from</param>
    ''' <param name="toPlayer">Name of the player to transfer votes to</param>
    ''' <param name="amount">Number of votes to transfer (must be positive)</param>
    Public Sub TransferVotes(fromPlayer As String, toPlayer As String, amount As Integer)
        If String.IsNullOrWhiteSpace(fromPlayer) OrElse String.IsNullOrWhiteSpace(toPlayer) Then
            Throw New ArgumentException("Player names cannot be empty")
        End If
        If amount <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(amount), "Amount must be positive")
        End If

        SyncLock _lock
            ' A transfer leaves the total unchanged. A source with too few votes leaves everything
            ' as is without error. Using the same name for both moves nothing but still raises the
            ' event.
            If _votes.ContainsKey(fromPlayer) AndAlso _votes.ContainsKey(toPlayer) AndAlso _votes(fromPlayer) >= amount Then
                _votes(fromPlayer) -= amount
                _votes(toPlayer) += amount
                _lastUpdateTime = DateTime.UtcNow
                UpdateMaxVotesPlayer()
                OnVotesUpdated()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Switches votes between two players, ensuring atomicity with rollback on failure
    ''' </summary>
    ''' <param name="player1">Name of the first player</param>
    ''' <param name="player2">Name of the second player</param>
    Public Sub SwitchVotesWithRollback(player1 As String, player2 As String)
        If String.IsNullOrWhiteSpace(player1) OrElse String.IsNullOrWhiteSpace(player2) Then
            Throw New ArgumentException("Player names cannot be empty")
        End If

        SyncLock _lock
            If Not _votes.ContainsKey(player1) OrElse Not _votes.ContainsKey(player2) Then
                Throw New ArgumentException("One or both players not found")
            End If
            Dim originalVotes As New Dictionary(Of String, Integer) From {
                {player1, _votes(player1)},
                {player2, _votes(player2)}
            }
            ' The restore covers an exception from a VotesUpdated handler raised after the swap.
            Try
                Dim temp As Integer = _votes(player1)
                _votes(player1) = _votes(player2)
                _votes(player2) = temp
                _lastUpdateTime = DateTime.UtcNow
                UpdateMaxVotesPlayer()
                OnVotesUpdated()
            Catch ex As Exception
                ' Rollback on failure
                _votes(player1) = originalVotes(player1)
                _votes(player2) = originalVotes(player2)
                UpdateMaxVotesPlayer()
                Throw
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Exports the current voting state to a CSV string
    ''' </summary>
    ''' <param name="includeHeaders">Indicates whether to include column headers (default true)</param>
    ''' <param name="delimiter">Delimiter character (default comma)</param>
    ''' <returns>CSV string of player votes</returns>
    Public Function ExportVotesToCsv(Optional includeHeaders As Boolean = True, Optional delimiter As Char = ","c) As String
        Dim sb As New StringBuilder()
        If includeHeaders Then
            ' The header is written before the lock is taken; player lines follow _votes
            ' enumeration order.
            sb.AppendLine($"Player{delimiter}Votes")
        End If
        SyncLock _lock
            For Each kvp In _votes
                sb.AppendLine($"{kvp.Key}{delimiter}{kvp.Value}")
            Next
        End SyncLock
        Return sb.ToString()
    End Function
#End Region

#Region "Advanced Analysis and Management Methods"
    ''' <summary>
    ''' Creates a ResourceManager for the executing assembly's ".g" resources.
    ''' </summary>
    ''' <returns>ResourceManager instance</returns>
    Friend Shared Function GetResourceManager() As Object
        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        Dim assemblyName As String = assembly.FullName
        ' The text before the first comma of FullName is the simple assembly name. "App,
        ' Version=..." gives "App", so the base name becomes "App.g".
        Dim shortName As String = assemblyName.Split(","c)(0)
        Dim resourceManager As Object = New ResourceManager($"{shortName}.g", assembly)
        Return resourceManager
    End Function

    ''' <summary>
    ''' Resets all votes to zero and then runs an optional callback
    ''' </summary>
    ''' <param name="onComplete">Optional action to execute after reset completes</param>
    Public Sub ResetVotesWithCallback(onComplete As Action)
        SyncLock _lock
            For Each player In _votes.Keys.ToList()
                _votes(player) = 0
            Next
            _totalVotes = 0
            _maxVotesPlayer = String.Empty
            _lastUpdateTime = DateTime.UtcNow
            OnVotesUpdated()
        End SyncLock
        ' The callback runs after the lock is released, so other threads may already have voted.
        ' Its exceptions reach the caller after the reset is done.
        If onComplete Is Nothing Then Return
        onComplete()
    End Sub

    ''' <summary>
    ''' Asynchronously increments vote count by 1 after a delay if voting is active and the player exists
    ''' </summary>
    ''' <param name="playerName">Name of the player to vote for</param>
    ''' <param name="delayMilliseconds">Delay in milliseconds before processing</param>
    ''' <param name="cancellationToken">Cancellation token to stop the operation</param>
    Public Sub IncrementVoteWithDelayAsync(playerName As String, delayMilliseconds As Integer, cancellationToken As CancellationToken)
        If String.IsNullOrWhiteSpace(playerName) Then
            Throw New ArgumentException("Player name required", NameOf(playerName))
        End If
        If delayMilliseconds < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(delayMilliseconds), "Delay cannot be negative")
        End If

        Task.Run(Async Function()
                     ' Cancellation during the delay throws TaskCanceledException here and the
                     ' task ends canceled. The check below covers cancellation between the delay
                     ' and the lock.
                     Await Task.Delay(delayMilliseconds, cancellationToken).ConfigureAwait(False)
                     If Not cancellationToken.IsCancellationRequested Then
                         SyncLock _lock
                             If _isVotingActive AndAlso _votes.ContainsKey(playerName) Then
                                 _votes(playerName) += 1
                                 _totalVotes += 1
                                 _lastUpdateTime = DateTime.UtcNow
                                 UpdateMaxVotesPlayer()
                                 OnVotesUpdated()
                             End If
                         End SyncLock
                     End If
                 End Function, cancellationToken)
    End Sub

    ''' <summary>
    ''' Groups players by whether their vote count is even or odd
    ''' </summary>
    ''' <returns>Dictionary mapping group names to lists of player names</returns>
    Public Function GetPlayerGroups() As Dictionary(Of String, List(Of String))
        SyncLock _lock
            ' Zero counts as even. Only groups with at least one player appear as keys.
            Return _votes.GroupBy(Function(kvp) If(kvp.Value Mod 2 = 0, "Even", "Odd")) _
            .ToDictionary(Function(g) g.Key, Function(g) g.Select(Function(kvp) kvp.Key).ToList())
        End SyncLock
    End Function

    ''' <summary>
    ''' Resets votes for all players not in the exception list
    ''' </summary>
    ''' <param name="exceptPlayers">Collection of player names to exclude from reset</param>
    Public Sub ResetVotesExcept(exceptPlayers As IEnumerable(Of String))
        If exceptPlayers Is Nothing Then
            Throw New ArgumentNullException(NameOf(exceptPlayers))
        End If

        Dim exceptions As New HashSet(Of String)(exceptPlayers)
        SyncLock _lock
            Dim updated As Boolean = False
            For Each player In _votes.Keys.ToList()
                ' Only players with non-zero counts change, each lowering the total by its count.
                ' Names match through the set's default case-sensitive comparer, and duplicates in
                ' the list collapse.
                If Not exceptions.Contains(player) AndAlso _votes(player) <> 0 Then
                    _totalVotes -= _votes(player)
                    _votes(player) = 0
                    updated = True
                End If
            Next

            ' No event when every remaining player was excepted or already at zero.
            If updated Then
                _lastUpdateTime = DateTime.UtcNow
                UpdateMaxVotesPlayer()
                OnVotesUpdated()
            End If
        End SyncLock
    End Sub
#End Region
End Class
End Namespace

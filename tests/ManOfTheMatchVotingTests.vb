Imports System.IO
Imports System.Threading
Imports i2PTr

''' <summary>
''' xUnit builds a new instance for each test, so every test gets a fresh voting object and its own
''' temporary folder, which Dispose deletes.
''' </summary>
Public Class ManOfTheMatchVotingTests
    Implements IDisposable

    Private ReadOnly voting As New ManOfTheMatchVoting()
    ''' <summary>
    ''' The folder is created at once, so exports into it find an existing directory.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "voting-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ' Starts voting with the players given and sets their counts.
    Private Sub Votes(ParamArray counts() As KeyValuePair(Of String, Integer))
        For Each c In counts
            voting.EnsurePlayerExists(c.Key)
        Next
        voting.StartVoting()
        For Each c In counts
            voting.SetPlayerVotes(c.Key, c.Value)
        Next
    End Sub

    Private Shared Function P(name As String, count As Integer) As KeyValuePair(Of String, Integer)
        Return New KeyValuePair(Of String, Integer)(name, count)
    End Function

    <Fact>
    Public Sub AVotingSession()
        Dim updates As New List(Of String)
        ' Records each VotesUpdated event as "name votes/total".
        AddHandler voting.VotesUpdated, Sub(name, votes, total) updates.Add($"{name} {votes}/{total}")
        voting.EnsurePlayerExists("Kane")
        voting.EnsurePlayerExists("Saka")
        ' xUnit's Throws checks the exact type, so an empty name must raise ArgumentNullException
        ' itself, not another ArgumentException.
        Assert.Throws(Of ArgumentNullException)(Sub() voting.IncrementVote(""))
        voting.IncrementVote("Kane")
        Assert.Equal(0, voting.GetTotalVotes()) ' stopped

        voting.StartVoting()
        voting.IncrementVote("Saka")
        voting.IncrementVote("Saka")
        voting.IncrementVote("Kane")
        ' The unknown name is ignored, so the total is 3: Saka 2 plus Kane 1.
        voting.IncrementVote("Nobody")
        Assert.Equal(3, voting.GetTotalVotes())
        Assert.Equal("Saka", voting.GetMaxVotesPlayer())
        ' The last recorded update is "Saka 2/3", even though Kane received the last counted vote.
        Assert.Equal("Saka 2/3", updates.Last())

        voting.StopVoting()
        voting.IncrementVote("Kane")
        ' Kane keeps the single vote from while voting was active; the vote after stopping is
        ' ignored.
        Assert.Equal(1, voting.GetPlayerVotes("Kane"))

        voting.ResetVotes()
        Assert.Equal(0, voting.GetTotalVotes())
        Assert.Equal("", voting.GetMaxVotesPlayer())
        ' Resetting zeroes the counts and clears the leader, but keeps the players.
        Assert.True(voting.IsPlayerInVoting("Kane"))

        voting.ResetAndRestartVoting()
        Assert.True(voting.IsVotingActive())
        voting.SimulateVoting(1)
        ' Starting from 0, a simulation is expected to add between 4 and 21 votes.
        Assert.InRange(voting.GetTotalVotes(), 4, 21)

        Dim out As New StringWriter()
        Dim original = Console.Out
        Console.SetOut(out)
        Try
            voting.DisplayResults()
        Finally
            ' Restoring in Finally keeps a failing DisplayResults from leaving the console
            ' redirected.
            Console.SetOut(original)
        End Try
        Assert.Contains($"Total Votes: {voting.GetTotalVotes()}", out.ToString())
        Assert.Contains($"Current Leader: {voting.GetMaxVotesPlayer()}", out.ToString())

        voting.StopVotingAfterTimeout(TimeSpan.FromMilliseconds(100))
        ' The 400 ms sleep leaves a margin over the 100 ms timeout.
        Thread.Sleep(400)
        Assert.False(voting.IsVotingActive())
    End Sub

    <Fact>
    Public Sub UpdatesAreStampedInUtcAndHandlerFailuresAreRolledBackOrPassedOn()
        Votes(P("A", 5), P("B", 3))
        ' The update time must be UTC both after SetPlayerVotes and after IncrementVote.
        Assert.Equal(DateTimeKind.Utc, voting.GetLastUpdateTime().Kind)
        voting.IncrementVote("B")
        Assert.Equal(DateTimeKind.Utc, voting.GetLastUpdateTime().Kind)

        ' From here on every update event throws, so each operation below fails at the point where
        ' it raises the event.
        AddHandler voting.VotesUpdated, Sub(name, votes, total) Throw New InvalidOperationException()
        Assert.Throws(Of InvalidOperationException)(Sub() voting.SwitchVotesWithRollback("A", "B"))
        Assert.Throws(Of InvalidOperationException)(Sub() voting.UpdateVotesTransaction(New Dictionary(Of String, Integer) From {{"B", 9}}))
        ' The votes are back at A 5 and B 4 (3 plus the earlier increment), so both the switch and
        ' the transaction rolled back when the handler threw.
        Assert.Equal({5, 4}, {voting.GetPlayerVotes("A"), voting.GetPlayerVotes("B")})
        Assert.Equal("A", voting.GetMaxVotesPlayer())
        ' The handler's exception comes out of the reset, and Task.Wait wraps it in an
        ' AggregateException.
        Assert.Throws(Of AggregateException)(Sub() Task.Run(Sub() voting.ResetVotesAsync()).Wait(5000))
    End Sub

    <Fact>
    Public Sub TheVoteStreamIsReadWhilePlayersAreAdded()
        Dim adding = Task.Run(Sub()
                                  For i = 1 To 50000
                                      voting.EnsurePlayerExists($"P{i}")
                                  Next
                              End Sub)
        While Not adding.IsCompleted
            ' Count forces a full enumeration while another thread is still adding players, so the
            ' stream must not fail on concurrent changes.
            voting.GenerateVoteStream(Integer.MaxValue).Count()
        End While
        ' Integer.MaxValue means no practical limit, so all 50000 players are streamed, even at
        ' zero votes.
        Assert.Equal(50000, voting.GenerateVoteStream(Integer.MaxValue).Count())
    End Sub

    <Fact>
    Public Sub VotesAreEdited()
        Votes(P("A", 4), P("B", 6), P("C", 0))
        voting.SetPlayerVotes("A", 7)
        ' 7 + 6 + 0 = 13.
        Assert.Equal(13, voting.GetTotalVotes())
        Assert.Throws(Of ArgumentException)(Sub() voting.SetPlayerVotes("Z", 1))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() voting.SetPlayerVotes("A", -1))

        voting.WeightedVote("C", 2.5)
        voting.WeightedVote("C", 3.5)
        Assert.Equal(6, voting.GetPlayerVotes("C"))
        voting.DecrementVotes({"C"}, 10)
        ' C drops from 6 and stops at 0 instead of going negative, and the total is back to 13 (7
        ' + 6 + 0).
        Assert.Equal(0, voting.GetPlayerVotes("C"))
        Assert.Equal(13, voting.GetTotalVotes())

        ' A goes from 7 to 4 and C from 0 to 3.
        voting.TransferVotes("A", "C", 3)
        voting.TransferVotes("C", "A", 4) ' too few: nothing moves
        Assert.Equal({4, 3}, {voting.GetPlayerVotes("A"), voting.GetPlayerVotes("C")})
        ' A 4 and B 6 become A 6 and B 4.
        voting.SwapVotes("A", "B")
        Assert.Equal({6, 4}, {voting.GetPlayerVotes("A"), voting.GetPlayerVotes("B")})
        voting.SwitchVotesWithRollback("A", "B")
        Assert.Equal(4, voting.GetPlayerVotes("A"))
        Assert.Throws(Of ArgumentException)(Sub() voting.SwitchVotesWithRollback("A", "Z"))

        ' Because of the unknown player Z, none of the changes apply: A stays 4 and the total
        ' stays 13 (4 + 6 + 3).
        Assert.Throws(Of ArgumentException)(Sub() voting.UpdateVotesTransaction(New Dictionary(Of String, Integer) From {{"A", 9}, {"Z", 1}}))
        Assert.Equal(4, voting.GetPlayerVotes("A"))
        Assert.Equal(13, voting.GetTotalVotes())
        voting.UpdateVotesTransaction(New Dictionary(Of String, Integer) From {{"A", 1}, {"B", 1}, {"C", 1}})
        ' Three players at 1 each, normalised towards 10, end at 3 each, 9 in total; the later CSV
        ' step confirms B and C are at 3.
        voting.NormalizeVotes(10)
        Assert.Equal(9, voting.GetTotalVotes())

        ' Only "A, 5" applies, with its space tolerated. The non-number, the unknown player, the
        ' line with three fields and the negative count are skipped, so B and C keep their 3 and
        ' the total is 5 + 3 + 3 = 11.
        voting.ProcessVoteCsvInput(String.Join(Environment.NewLine, {"A, 5", "B,x", "Z,3", "C,2,1", "B,-1"}))
        Assert.Equal({5, 3, 3}, {voting.GetPlayerVotes("A"), voting.GetPlayerVotes("B"), voting.GetPlayerVotes("C")})
        Assert.Equal(11, voting.GetTotalVotes())

        ' A gains 1 and B gains 2, and Z is ignored: 6 + 5 + 3 = 14.
        voting.AddVotesInParallel({"A", "B", "B", "Z"})
        Assert.Equal({6, 5}, {voting.GetPlayerVotes("A"), voting.GetPlayerVotes("B")})
        Assert.Equal(14, voting.GetTotalVotes())

        voting.AddWeightedVoteExcludingLeader("A") ' A leads
        ' C, not the leader, goes from 3 to 4.
        voting.AddWeightedVoteExcludingLeader("C")
        Assert.Equal({6, 4}, {voting.GetPlayerVotes("A"), voting.GetPlayerVotes("C")})

        voting.ResetVotesExcept({"A"})
        ' Only A's 6 votes survive.
        Assert.Equal(6, voting.GetTotalVotes())
        voting.RemoveZeroVotePlayers()
        ' B is removed because its votes were zeroed by the previous reset.
        Assert.False(voting.IsPlayerInVoting("B"))
        voting.RemovePlayer("A")
        Assert.Equal(0, voting.GetTotalVotes())
        Assert.Equal("", voting.GetMaxVotesPlayer())
    End Sub

    <Fact>
    Public Sub AsyncAndRetriedVotes()
        Votes(P("A", 0))
        voting.IncrementVoteAsync("A")
        ' The increments run in the background, so the count is polled for up to 5 seconds until
        ' all three have landed.
        voting.IncrementVoteWithDelayAsync("A", 50, CancellationToken.None)
        voting.VoteWithRetry("A", 3)
        Assert.True(SpinWait.SpinUntil(Function() voting.GetPlayerVotes("A") = 3, 5000))
        Using cancelled As New CancellationTokenSource()
            cancelled.Cancel()
            voting.IncrementVoteAsync("A", cancelled.Token)
            ' Both tokens are already cancelled, so neither call may add a vote.
            voting.IncrementVoteWithDelayAsync("A", 0, cancelled.Token)
        End Using
        voting.StopVoting()
        voting.VoteWithRetry("A", 2)
        ' The pause lets any background retries finish; with voting stopped the total must stay 3.
        Thread.Sleep(200)
        Assert.Equal(3, voting.GetTotalVotes())
        ' The result is not awaited, yet the total is checked at once, so the reset has already
        ' taken effect when the call returns.
        voting.ResetVotesAsync()
        Assert.Equal(0, voting.GetTotalVotes())
    End Sub

    <Fact>
    Public Sub StatisticsOfTheVotes()
        ' Votes of 1, 1, 4 and 2, for a total of 8.
        Votes(P("Ann", 1), P("Bob", 1), P("amy", 4), P("Cy", 2))
        ' amy's share is 4 / 8 = 50%.
        Assert.Equal(50.0, voting.CalculatePercentage("amy"), 6)
        ' The shares 1/8, 1/8, 1/2 and 1/4 give 3/8 + 3/8 + 1/2 + 1/2 = 1.75, so the entropy is in
        ' bits (base 2).
        Assert.Equal(1.75, voting.CalculateVoteEntropy(), 6)
        ' Sorted 1, 1, 2, 4, the median is (1 + 2) / 2 = 1.5.
        Assert.Equal(1.5, voting.GetMedianVotes(), 6)
        ' The mean is 2, the squared deviations are 1, 1, 0 and 4, and 6 / 4 = 1.5, so this is the
        ' population variance.
        Assert.Equal(Math.Sqrt(1.5), voting.GetVoteStandardDeviation(), 6)
        ' The cubed deviations are -1, -1, 0 and 8, and 6 / 4 = 1.5, divided by the standard
        ' deviation cubed, 1.5^1.5.
        Assert.Equal(1.5 / Math.Pow(1.5, 1.5), voting.GetVoteSkewness(), 6)
        Assert.Equal({"amy", "Cy", "Ann", "Bob"}, voting.GetSortedVotes().Select(Function(v) v.Key))
        ' Ann and Bob tie, yet they get distinct ranks, 3 and 4.
        Assert.Equal(New Dictionary(Of String, Integer) From {{"amy", 1}, {"Cy", 2}, {"Ann", 3}, {"Bob", 4}}, voting.GetPlayerRanks().OrderBy(Function(r) r.Value).ToDictionary(Function(r) r.Key, Function(r) r.Value))
        ' With a bucket width of 3, "0 - 2" holds 1, 1 and 2, and "3 - 5" holds 4.
        Assert.Equal(New Dictionary(Of String, Integer) From {{"0 - 2", 3}, {"3 - 5", 1}}, voting.BucketVotes(3))
        Assert.Equal({"amy", "Cy"}, voting.GetPlayerGroups()("Even"))
        ' The decimal separator follows the current culture, so a comma is normalised before
        ' comparing.
        Assert.Equal("50.00%", voting.GetVoteProportions()("amy").Replace(",", "."))
        ' The expected value is 0.25, not Ann's vote share of 0.125.
        Assert.Equal(0.25, voting.CalculateWinProbabilities()("Ann"), 6)
        Assert.Equal({"Ann", "Bob", "Cy"}, voting.GetPlayersInVoteRange(1, 2))
        ' Ann and Bob, at exactly 1, are left out, so the minimum is exclusive.
        Assert.Equal({"amy", "Cy"}, voting.GetPlayersWithMinVotes(1))
        ' Ann's 1 and amy's 4 both count under the upper-case 'A': 5.
        Assert.Equal(5, voting.GetVoteDistributionByLetter()("A"c))
        Assert.Equal({"amy", "Cy"}, voting.GenerateVoteStream(2).Select(Function(v) v.Key))
        Assert.Equal({1, 1, 2, 4}, voting.GenerateVoteStream().Select(Function(v) v.Value))
        ' The difference is 4 - 1 = 3.
        Assert.Equal("Ann has 1 votes, amy has 4 votes. Difference: 3", voting.GetPlayerVoteComparison("Ann", "amy"))
        Assert.Equal(4, voting.GetReadOnlyVotes()("amy"))
    End Sub

    <Fact>
    Public Sub FilesAndText()
        ' This name has a double quote and a backslash, to test how each export escapes text.
        Votes(P("Ann", 1), P("Bo""b\", 3))
        Dim csv = Path.Combine(folder, "results.csv")
        voting.ExportResultsToCsv(csv)
        ' The name is written as it is, without CSV quoting; the percentages have two decimals and
        ' the total row shows a plain 100, with culture commas normalised before comparing.
        Assert.Equal({"Player,Votes,Percentage", "Ann,1,25.00", "Bo""b\,3,75.00", "Total Votes,4,100"}, File.ReadAllLines(csv).Select(Function(l) l.Replace("25,00", "25.00").Replace("75,00", "75.00")))
        ' The header here is optional and the separator is a parameter; every row, the last one
        ' too, ends with a newline.
        Assert.Equal("Player;Votes" & Environment.NewLine & "Ann;1" & Environment.NewLine & "Bo""b\;3" & Environment.NewLine, voting.ExportVotesToCsv(True, ";"c))

        Dim xml = Path.Combine(folder, "results.xml")
        voting.ExportResultsToXml(xml)
        Dim doc = XDocument.Load(xml)
        Assert.Equal("4", doc.Root.Element("TotalVotes").Value)
        ' The leader name comes back unchanged through XML escaping.
        Assert.Equal("Bo""b\", doc.Root.Element("Leader").Value)

        ' JSON escapes the quote as \" and the backslash as \\.
        Assert.Equal("{""votes"":[{""player"":""Ann"",""count"":1},{""player"":""Bo\""b\\"",""count"":3}],""totalVotes"":4,""leader"":""Bo\""b\\""}", voting.GenerateJsonOutput())
        Dim report = voting.GetVotingProgressReport()
        ' The first line break is Environment.NewLine and the player lines end with vbCrLf; 1 of 4
        ' votes shows as 25.0%.
        Assert.StartsWith("Voting Progress Report:" & Environment.NewLine & "Ann: 1 votes (25.0%)" & vbCrLf, report)
        Assert.Contains("Leader: Bo""b\" & vbCrLf, report)

        Dim state = Path.Combine(folder, "state.bin")
        voting.SaveVotingStateToBinary(state)
        ' A missing subdirectory is not created, so saving there throws.
        Assert.Throws(Of DirectoryNotFoundException)(Sub() voting.SaveVotingStateToBinary(Path.Combine(folder, "missing", "state.bin")))
        Dim restored As New ManOfTheMatchVoting()
        Assert.True(restored.LoadVotingStateFromBinary(state))
        ' The loaded copy must match the original's votes and leader exactly.
        Assert.Equal(voting.GenerateJsonOutput(), restored.GenerateJsonOutput())
        Assert.True(restored.IsVotingActive())
        ' A missing file gives False rather than an exception.
        Assert.False(restored.LoadVotingStateFromBinary(Path.Combine(folder, "missing.bin")))
        File.WriteAllBytes(state, {1, 0, 0})
        Assert.False(restored.LoadVotingStateFromBinary(state))
        ' A three-byte corrupt file is rejected and the state loaded before, 4 votes, is kept.
        Assert.Equal(4, restored.GetTotalVotes())

        Dim log = Path.Combine(folder, "voting.log")
        voting.LogVotingStateAsync(log)
        ' The log is written in the background, so the test polls up to 5 seconds for the leader
        ' line.
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("Leader,Bo""b\"), 5000))
        Assert.Contains("Ann,1", File.ReadAllText(log))
        voting.ResetVotesWithLogging(log)
        ' The reset appends a final UTC timestamp line in the form yyyy-MM-dd HH:mm:ss.
        Assert.Matches("Votes reset at \d{4}-\d\d-\d\d \d\d:\d\d:\d\d UTC", File.ReadAllLines(log).Last())
        Assert.Equal(0, voting.GetTotalVotes())
    End Sub
End Class

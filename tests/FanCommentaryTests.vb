Imports System.IO
Imports System.Net
Imports System.Reflection
Imports i2PTr

Public Class FanCommentaryTests
    Implements IDisposable

    Private ReadOnly commentary As New FanCommentary()
    ''' <summary>
    ''' Each test gets its own unique folder path, which is not created here; the first test expects
    ''' InitializeCommentaryDirectory to create it.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "commentary-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Collects everything FanCommentary writes to the console, so Said always returns the whole
    ''' history and the Contains checks below match messages from any earlier step.
    ''' </summary>
    Private ReadOnly output As New StringWriter()
    Private ReadOnly originalOut As TextWriter = Console.Out

    Public Sub New()
        ' Points the private field _commentaryFilePath at the temporary folder so every file the
        ' instance writes lands there. GetField returns Nothing if no field has that exact name,
        ' and SetValue then fails, so a renamed field breaks every test in this class.
        GetType(FanCommentary).GetField("_commentaryFilePath", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(commentary, folder)
        Console.SetOut(output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(originalOut)
        ' The folder exists only in tests that initialise the directory, hence the check; the
        ' recursive delete also removes the recorded commentary files.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    Private Function Said() As String
        Return output.ToString()
    End Function

    ' Points the connectivity check of My.Settings at a listener on this machine.
    Private Shared Sub SetCheckUrl(url As String)
        ' My.MySettings is reached by reflection in FanCommentary's assembly; Default is read with
        ' no target, so it is a shared instance.
        Dim settings = GetType(FanCommentary).Assembly.GetType("My.MySettings").GetProperty("Default").GetValue(Nothing)
        ' The indexer changes the value in memory only and is not saved, but the change stays on
        ' the shared Default instance for later code in the same process.
        CType(settings, System.Configuration.ApplicationSettingsBase)("ConnectivityCheckUrl") = url
    End Sub

    <Fact>
    Public Sub RecordingIsSavedPlayedAndUploaded()
        commentary.InitializeCommentaryDirectory()
        Assert.Contains("Commentary directory created.", Said())
        commentary.InitializeCommentaryDirectory()
        Assert.Contains("Commentary directory already exists.", Said())

        commentary.StopRecording()
        Assert.Contains("No active recording to stop.", Said())
        ' Game 7 is synced before recording starts, and the saved file read below is expected to
        ' be named after that game: commentary_7.txt.
        commentary.SyncCommentaryWithVideo(7, TimeSpan.FromMinutes(12))
        commentary.StartRecording()
        commentary.StartRecording()
        Assert.Contains("Already recording", Said())
        ' A 2.5 second recording; the range of 2 to 4 saved lines checked below leaves room for
        ' timing jitter.
        Threading.Thread.Sleep(2500)
        commentary.StopRecording()

        Dim saved = File.ReadAllLines(Path.Combine(folder, "commentary_7.txt"))
        Assert.InRange(saved.Length, 2, 4)
        ' The duration is expected to be 5 seconds per saved line, so 3 lines give 15 seconds.
        Assert.Equal(TimeSpan.FromSeconds(5 * saved.Length), commentary.CalculateCommentaryDuration())
        commentary.PlayCommentary()
        ' Playback prints a header and then each saved line on its own line, in file order.
        Assert.Contains("Playing back commentary..." & Environment.NewLine & String.Join(Environment.NewLine, saved), Said())

        ' Next(1000) gives 0 to 999, so the port falls between 19000 and 19999, which makes a
        ' clash with a port already in use less likely.
        Dim port = 19000 + New Random().Next(1000)
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            ' Answers exactly one request, closing it with the default status 200, so only the
            ' first connectivity check finds a server.
            Dim serve = Threading.Tasks.Task.Run(Sub() listener.GetContext().Response.Close())
            SetCheckUrl($"http://127.0.0.1:{port}/")
            commentary.UploadCommentary()
            ' The sleep keeps the listener open while the upload finishes; leaving the Using block
            ' then closes it.
            Threading.Thread.Sleep(5500)
        End Using
        commentary.GenerateCommentaryReport()
        Assert.Contains("Total uploaded commentaries: 1", Said())

        ' The listener is closed by now, so the same check URL fails and the upload is refused.
        commentary.UploadCommentary()
        Assert.Contains("No internet connection. Upload failed.", Said())
        commentary.GenerateCommentaryReport()
        ' The output is cumulative, so this proves the failed upload did not raise the count to 2.
        Assert.DoesNotContain("Total uploaded commentaries: 2", Said())
    End Sub

    <Fact>
    Public Sub SyncAndClear()
        commentary.PlayCommentary()
        Assert.Contains("No commentary available to play back.", Said())
        commentary.UploadCommentary()
        Assert.Contains("No commentary to upload.", Said())
        ' Syncing the same game twice is allowed and still leaves it synced.
        commentary.SyncCommentaryWithVideo(3, TimeSpan.FromSeconds(30))
        commentary.SyncCommentaryWithVideo(3, TimeSpan.FromSeconds(45))
        Assert.True(commentary.IsGameSynced(3))
        Assert.False(commentary.IsGameSynced(4))
        ' Clearing also drops the sync state, not only the recorded text.
        commentary.ClearCommentary()
        Assert.False(commentary.IsGameSynced(3))
    End Sub

    <Fact>
    Public Sub TextToolsFollowTheirRules()
        ' Whitespace-only input is rejected, and the limit of 500 characters is inclusive.
        Assert.False(commentary.ValidateCommentaryInput("  "))
        Assert.False(commentary.ValidateCommentaryInput(New String("a"c, 501)))
        Assert.True(commentary.ValidateCommentaryInput(New String("a"c, 500)))

        ' Word matching ignores case, since "GREAT" counts as positive.
        Assert.Equal("Positive", commentary.AnalyzeSentiment("A GREAT match"))
        ' Two positive words against one negative still give Neutral.
        Assert.Equal("Neutral", commentary.AnalyzeSentiment("great great bad"))
        ' "badly" is expected not to count as the negative word "bad".
        Assert.Equal("Neutral", commentary.AnalyzeSentiment("played badly"))
        Assert.Equal("Negative", commentary.AnalyzeSentiment("a terrible fail"))

        ' Punctuation is stripped and case folded, so "Goal!", "goal," and "GOAL" all count as
        ' "goal": 3.
        Assert.Equal(New Dictionary(Of String, Integer) From {{"goal", 3}}, commentary.AnalyzeTextFrequency("Goal! goal, GOAL"))
        Dim counts = commentary.AnalyzeTextFrequency("a b b")
        ' The most frequent word comes first: b (2) before a (1).
        Assert.Equal("b", counts.Keys.First())

        Assert.Equal("English", commentary.DetectLanguage("the y"))
        Assert.Equal("Spanish", commentary.DetectLanguage("el gol de y"))
        Assert.Equal("English", commentary.DetectLanguage("the, the!"))

        ' Suggestions follow the word order of the input, so "realy" comes before "teh".
        Assert.Equal({"Replace 'teh' with 'the'", "Replace 'realy' with 'really'"}.Reverse(), commentary.CheckGrammarAndSpelling("realy teh"))
        ' The capitalised "Teh" is not flagged, so matching is case-sensitive and the fallback
        ' message is returned.
        Assert.Equal({"No major issues detected. Great job!"}, commentary.CheckGrammarAndSpelling("Teh"))

        ' The references "A|B" go in order to the non-empty lines; the empty line is skipped, and
        ' "three" is left untagged once the references run out.
        Dim tagged = commentary.AddPlayerOrTeamReference("A|B", String.Join(Environment.NewLine, {"one", "", "two", "three"}))
        Assert.Equal({"[A] one", "[B] two", "three"}, tagged.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
        ' An empty reference list still tags the first line, with empty brackets.
        Assert.StartsWith("[] one", commentary.AddPlayerOrTeamReference("", "one"))
    End Sub
End Class

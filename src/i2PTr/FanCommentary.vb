Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Media

Namespace i2PTr
Public Class FanCommentary
    Private _commentaryFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "FanCommentary")
    ' Directory where commentary will be saved
    Private _currentGameID As Integer = 0
    ' Store the current game being commented on
    Private _userCommentary As New List(Of String)
    ' Store the commentary text being recorded
    Private _syncedTimestamps As New Dictionary(Of Integer, TimeSpan)
    ' Store GameID -> Timestamp pairs
    Private _audioRecorder As New SoundPlayer
    ' Placeholder for audio recorder object (simulated)
    Private _isRecording As Boolean = False
    ' Track if recording is active
    Private _uploadedCommentaries As Integer = 0
    ' Track number of commentaries uploaded for reporting
    Private _recordingTask As Task
    ' The background RecordAudio loop of the active recording

    ' Method to initialize the commentary directory
    Public Sub InitializeCommentaryDirectory()
        If Not Directory.Exists(_commentaryFilePath) Then
            Directory.CreateDirectory(_commentaryFilePath)
            Console.WriteLine("Commentary directory created.")
        Else
            Console.WriteLine("Commentary directory already exists.")
        End If
    End Sub

    ' Method to start recording commentary
    Public Sub StartRecording()
        ' This guard keeps a second start from resetting an active recording.
        If _isRecording Then
            Console.WriteLine("Already recording. Please stop the current recording first.")
            Return
        End If

        _isRecording = True
        _recordingTask = Task.Run(AddressOf RecordAudio)

        ' Simulate recording startup
        Console.WriteLine("Recording started...")
    End Sub

    ' Method to stop recording
    Public Sub StopRecording()
        If Not _isRecording Then
            Console.WriteLine("No active recording to stop.")
            Return
        End If

        _isRecording = False
        _recordingTask.Wait()

        ' Simulate stopping the recording
        Console.WriteLine("Recording stopped.")
        SaveCommentary()
    End Sub

    ' Method to sync the commentary with a game ID and timestamp
    Public Sub SyncCommentaryWithVideo(ByVal gameID As Integer, ByVal timestamp As TimeSpan)
        ' Each game keeps a single timestamp, and a later sync overwrites the earlier one.
        If _syncedTimestamps.ContainsKey(gameID) Then
            _syncedTimestamps(gameID) = timestamp
        Else
            _syncedTimestamps.Add(gameID, timestamp)
        End If

        _currentGameID = gameID
        Console.WriteLine($"Synced commentary for Game ID {gameID} at {timestamp}.")
    End Sub

    ' Method to play back the recorded commentary (simulated)
    Public Sub PlayCommentary()
        If _userCommentary.Count = 0 Then
            Console.WriteLine("No commentary available to play back.")
            Return
        End If

        Console.WriteLine("Playing back commentary...")

        ' Simulate playback
        For Each line In _userCommentary
            Console.WriteLine(line)
            Threading.Thread.Sleep(1000)
            ' Simulate a delay for each line of commentary
        Next
    End Sub

    ' Method to upload commentary to a server (simulated)
    Public Sub UploadCommentary()
        If _userCommentary.Count = 0 Then
            Console.WriteLine("No commentary to upload.")
            Return
        End If

        Console.WriteLine("Uploading commentary to the server...")
        UploadToServer()
    End Sub

    ' Method to clear all recorded commentary
    Public Sub ClearCommentary()
        _userCommentary.Clear()
        ' Timestamps are cleared too, so IsGameSynced returns False for every game afterwards.
        _syncedTimestamps.Clear()
        Console.WriteLine("All recorded commentary cleared.")
    End Sub

    ' Method to generate a report on uploaded commentaries (simulated)
    Public Sub GenerateCommentaryReport()
        Console.WriteLine($"Total uploaded commentaries: {_uploadedCommentaries}")
        Console.WriteLine("Report generated successfully.")
    End Sub

    ' Private method to load synced timestamps from a file
    Private Sub LoadSyncedTimestamps()
        Dim timestampsFile As String = Path.Combine(_commentaryFilePath, "synced_timestamps.txt")
        If File.Exists(timestampsFile) Then
            Dim lines As String() = File.ReadAllLines(timestampsFile)
            For Each line In lines
                Dim parts = line.Split(","c)
                If parts.Length = 2 Then
                    Dim gameID As Integer = Integer.Parse(parts(0))
                    Dim timestamp As TimeSpan = TimeSpan.Parse(parts(1))
                    ' Add throws if a game ID repeats in the file or is already in memory. The
                    ' Parse calls throw on malformed text. Lines without exactly one comma are
                    ' skipped.
                    _syncedTimestamps.Add(gameID, timestamp)
                End If
            Next
            Console.WriteLine("Synced timestamps loaded from file.")
        Else
            Console.WriteLine("No synced timestamps file found.")
        End If
    End Sub

    ' Validate user input for commentary
    Public Function ValidateCommentaryInput(ByVal input As String) As Boolean
        If String.IsNullOrWhiteSpace(input) Then
            Console.WriteLine("Invalid input: Commentary cannot be empty.")
            Return False
        End If
        ' Length counts UTF-16 code units, not visible characters.
        If input.Length > 500 Then
            Console.WriteLine("Invalid input: Commentary exceeds 500 characters.")
            Return False
        End If
        Return True
    End Function

    ' Calculate the total runtime of the recorded commentary (simulated)
    Public Function CalculateCommentaryDuration() As TimeSpan
        ' Example: three lines give 15 seconds.
        Dim simulatedDuration As Integer = _userCommentary.Count * 5
        ' Simulate 5 seconds per commentary line
        Return TimeSpan.FromSeconds(simulatedDuration)
    End Function

    ' Check if a game has been synced
    Public Function IsGameSynced(ByVal gameID As Integer) As Boolean
        Return _syncedTimestamps.ContainsKey(gameID)
    End Function

    ' Method to check if there's an active internet connection
    Public Function CheckInternetConnection() As Boolean
        Try
            Using client As New HttpClient()
                ' Result blocks the caller until the request finishes. Any non-2xx status returns
                ' False, and any thrown exception returns False through the Catch.
                Dim result = client.GetAsync(My.Settings.ConnectivityCheckUrl).Result
                Return result.IsSuccessStatusCode
            End Using
        Catch ex As Exception
            Console.WriteLine($"Error checking internet connectivity: {ex.Message}")
            Return False
        End Try
    End Function

    ' Method to simulate recording audio (background process)
    Private Sub RecordAudio()
        ' This loop runs on the task StartRecording starts, until StopRecording clears the flag.
        While _isRecording
            Console.WriteLine("Recording audio...")
            ' Simulate recording some commentary line
            _userCommentary.Add($"Commentary line {_userCommentary.Count + 1} for game {_currentGameID}")
            Threading.Thread.Sleep(1000)
        End While
    End Sub

    ' Method to save the recorded commentary to a file
    Private Sub SaveCommentary()
        Dim fileName As String = $"commentary_{_currentGameID}.txt"
        Dim commentaryFile As String = Path.Combine(_commentaryFilePath, fileName)
        File.WriteAllLines(commentaryFile, _userCommentary)
        Console.WriteLine($"Commentary saved to {commentaryFile}.")
    End Sub

    ' Method to simulate uploading commentary to a server
    Private Async Sub UploadToServer()
        If Not CheckInternetConnection() Then
            Console.WriteLine("No internet connection. Upload failed.")
            Return
        End If

        ' Simulate server upload
        Await Task.Delay(5000)
        ' Simulate upload time
        _uploadedCommentaries += 1
        Console.WriteLine("Commentary uploaded successfully.")
    End Sub

    ' Advanced Sentiment Analysis
    Public Function AnalyzeSentiment(ByVal commentary As String) As String
        ' Enhanced sentiment analysis using regex to identify positive and negative words
        Dim positiveWords As String() = {"\bgreat\b", "\bawesome\b", "\bexciting\b", "\bbrilliant\b"}
        Dim negativeWords As String() = {"\bterrible\b", "\bbad\b", "\bdisappointing\b", "\bfail\b"}

        ' Each pattern counts once however often it occurs, so "great great bad" scores 1 to 1 and
        ' comes out Neutral. The \b boundaries keep "badly" from counting as "bad".
        Dim positiveScore = positiveWords.Count(Function(word) Regex.IsMatch(commentary, word, RegexOptions.IgnoreCase))
        Dim negativeScore = negativeWords.Count(Function(word) Regex.IsMatch(commentary, word, RegexOptions.IgnoreCase))

        If positiveScore > negativeScore Then Return "Positive"
        If negativeScore > positiveScore Then Return "Negative"
        Return "Neutral"
    End Function

    ' Text Frequency Analysis
    Public Function AnalyzeTextFrequency(ByVal commentary As String) As Dictionary(Of String, Integer)
        Dim wordCounts As New Dictionary(Of String, Integer)

        ' Only these five characters separate words. Tabs, newlines and apostrophes stay inside
        ' words, so "Goal! goal, GOAL" gives {"goal": 3}.
        Dim words As String() = commentary.Split(New Char() {" "c, "."c, ","c, "!"c, "?"c}, StringSplitOptions.RemoveEmptyEntries)

        For Each word In words
            Dim normalizedWord As String = word.ToLower().Trim()
            If Not wordCounts.ContainsKey(normalizedWord) Then
                wordCounts.Add(normalizedWord, 1)
            Else
                wordCounts(normalizedWord) += 1
            End If
        Next

        ' Return the words ordered by frequency, most frequent first
        Return wordCounts.OrderByDescending(Function(kvp) kvp.Value).ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
    End Function

    ' Language Detection using N-grams
    Public Function DetectLanguage(ByVal commentary As String) As String
        ' Simple language detection based on common n-grams
        Dim languageModels As New Dictionary(Of String, Dictionary(Of String, Double)) From {
            {"English", New Dictionary(Of String, Double) From {{"the", 0.05}, {"and", 0.03}, {"of", 0.02}}},
            {"Spanish", New Dictionary(Of String, Double) From {{"el", 0.04}, {"y", 0.03}, {"de", 0.02}}}
        }

        ' Words are split on spaces only, so "the," or "the!" keeps its punctuation and does not
        ' match the model.
        Dim words = commentary.Split(" "c)
        Dim languageScores As New Dictionary(Of String, Double)

        For Each language In languageModels.Keys
            languageScores(language) = 0
            For Each word In words
                Dim normalizedWord As String = word.ToLower().Trim()
                If languageModels(language).ContainsKey(normalizedWord) Then
                    languageScores(language) += languageModels(language)(normalizedWord)
                End If
            Next
        Next

        ' Ties, including text with no known words where every score is 0, go to whichever
        ' language the dictionary enumerates first, because OrderByDescending keeps input order
        ' for equal values. Example: "the y" scores English 0.05 and Spanish 0.03, so the result
        ' is English.
        Return languageScores.OrderByDescending(Function(kvp) kvp.Value).First().Key
    End Function

    ' Grammar and Spell Check (simulated)
    Public Function CheckGrammarAndSpelling(ByVal commentary As String) As List(Of String)
        ' Placeholder for a more complex grammar/spell checker
        Dim corrections As New List(Of String)

        ' Example simple checks
        Dim possibleErrors = New String() {"realy", "thier", "recieve", "wich", "teh"}
        Dim corrections_map = New String() {"really", "their", "receive", "which", "the"}

        For i As Integer = 0 To possibleErrors.Length - 1
            ' This match is case-sensitive and also hits inside longer words. possibleErrors and
            ' corrections_map are paired by index, so both arrays must keep the same length and
            ' order.
            If commentary.Contains(possibleErrors(i)) Then
                corrections.Add($"Replace '{possibleErrors(i)}' with '{corrections_map(i)}'")
            End If
        Next

        ' The list is never empty. A caller cannot use Count = 0 to mean "no issues".
        If corrections.Count = 0 Then
            corrections.Add("No major issues detected. Great job!")
        End If

        Return corrections
    End Function

    ' Add Player or Team References
    Public Function AddPlayerOrTeamReference(ByVal references As String, ByVal commentary As String) As String
        ' An empty references string still gives one empty element, so the first line gets the
        ' prefix "[] ".
        Dim lines As String() = references.Split("|"c)

        Dim updatedCommentary As New System.Text.StringBuilder()
        Dim referenceIndex As Integer = 0

        ' CR and LF are separate split characters, so a CRLF pair yields no empty entry, and blank
        ' lines are dropped. References are handed out in order to the first non-empty lines.
        ' Example: "A|B" with three lines tags only the first two, and any extra references are
        ' ignored.
        For Each line As String In commentary.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            If referenceIndex < lines.Length Then
                updatedCommentary.AppendLine($"[{lines(referenceIndex)}] {line}")
                referenceIndex += 1
            Else
                updatedCommentary.AppendLine(line)
            End If
        Next

        Return updatedCommentary.ToString()
    End Function
End Class
End Namespace

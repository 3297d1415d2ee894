Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports System.Timers
Imports System.Net.WebSockets

Namespace FanResponse
Public Class FanResponseController
    Inherits Form

    Dim fanReactions As New Dictionary(Of String, Integer)()
    Dim sensorData As New List(Of Double)()
    Dim socialMediaStream As New HttpClient()
    Dim moodScore As Double = 0.0
    Dim updateTimer As Timers.Timer
    Dim isTracking As Boolean = False

    Public Sub New()
        InitializeControls()
        ConfigureTimer()
        AddHandler updateTimer.Elapsed, AddressOf OnUpdateTimerElapsed
    End Sub

    ' Each tick adds a sensor reading, counts the fans' reaction to the social-media text with the
    ' commentary sentiment rule (a "Neutral" text counts under neither), recalculates the mood
    ' score and shows it. Elapsed runs on a pool thread, so the label is set through Invoke.
    Private Sub OnUpdateTimerElapsed(sender As Object, e As ElapsedEventArgs)
        AddSensorData(SimulateSensorData())
        Dim reaction As String = New i2PTr.FanCommentary().AnalyzeSentiment(FetchSocialMediaData())
        If reaction <> "Neutral" Then
            fanReactions(reaction) = If(fanReactions.ContainsKey(reaction), fanReactions(reaction), 0) + 1
        End If
        CalculateMoodScore()
        Dim lblStatus As Control = Controls("lblStatus")
        Dim status As String = GetMoodScoreText() & Environment.NewLine & AnalyzeTrends()
        lblStatus.Invoke(New Action(Sub() lblStatus.Text = status))
    End Sub

    ' Initialize UI controls
    Private Sub InitializeControls()
        Dim btnStartTracking As New Button() With {.Text = "Start Tracking", .Location = New Point(10, 10)}
        AddHandler btnStartTracking.Click, AddressOf StartTracking_Click
        Me.Controls.Add(btnStartTracking)

        Dim btnStopTracking As New Button() With {.Text = "Stop Tracking", .Location = New Point(120, 10)}
        AddHandler btnStopTracking.Click, AddressOf StopTracking_Click
        Me.Controls.Add(btnStopTracking)

        ' The name lets the label be found later through Controls, since the local variable goes
        ' out of scope.
        Dim lblStatus As New Label() With {.Name = "lblStatus", .Text = "Status: Idle", .Location = New Point(10, 50), .AutoSize = True}
        Me.Controls.Add(lblStatus)
    End Sub

    ' Configure the timer for real-time updates
    Private Sub ConfigureTimer()
        ' System.Timers.Timer raises Elapsed on a thread-pool thread, and AutoReset makes it fire
        ' every 5 seconds until stopped.
        updateTimer = New System.Timers.Timer(5000)
        updateTimer.AutoReset = True
    End Sub

    ' Start tracking fan reactions and sensor data
    Private Sub StartTracking_Click(sender As Object, e As EventArgs)
        ' The guard stops a second click from restarting the session, and each new session starts
        ' from cleared data.
        If Not isTracking Then
            isTracking = True
            fanReactions.Clear()
            sensorData.Clear()
            moodScore = 0.0
            ' ConfigureTimer must have run first, or updateTimer is Nothing here.
            updateTimer.Start()
        End If
    End Sub

    ' Stop tracking
    Private Sub StopTracking_Click(sender As Object, e As EventArgs)
        If isTracking Then
            isTracking = False
            updateTimer.Stop()
        End If
    End Sub

    ' Add sensor data
    Private Sub AddSensorData(data As Double)
        sensorData.Add(data)
        ' Keeps a rolling window of the 100 newest readings by dropping the oldest.
        If sensorData.Count > 100 Then
            sensorData.RemoveAt(0)
        End If
    End Sub

    ' Sample social media text
    Private Function FetchSocialMediaData() As String
        Return "The match is great! Fans are excited and love the atmosphere. Some are angry about the referee."
    End Function

    ' Simulate sensor data for demonstration
    Private Function SimulateSensorData() As Double
        Dim rnd As New Random()
        Return rnd.NextDouble() * 100
    End Function

    ' Calculate mood-based broadcast score using fan reactions and sensor data
    Private Function CalculateMoodScore() As Double
        Dim positiveCount As Integer = If(fanReactions.ContainsKey("Positive"), fanReactions("Positive"), 0)
        Dim negativeCount As Integer = If(fanReactions.ContainsKey("Negative"), fanReactions("Negative"), 0)

        ' Compute mood-based score
        Dim fanMoodScore As Double = If(positiveCount + negativeCount > 0, (positiveCount - negativeCount) / (positiveCount + negativeCount), 0)

        ' Compute average sensor data influence
        Dim sensorInfluence As Double = 0.0
        If sensorData.Count > 0 Then
            sensorInfluence = sensorData.Average()
        End If

        ' Combine fan and sensor data
        moodScore = fanMoodScore * 0.6 + (sensorInfluence / 100) * 0.4
        Return moodScore
    End Function

    ' Save mood score and mood analysis data to persistent storage
    Private Function SaveMoodData(filePath As String) As Boolean
        Try
            Dim data As New List(Of String)()
            ' F2 rounds to two decimals, so a loaded score can differ from the one that was saved.
            data.Add($"Mood Score: {moodScore:F2}")
            data.Add($"Timestamp: {DateTime.Now}")
            File.WriteAllLines(filePath, data)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Load mood analysis data from persistent storage
    Private Function LoadMoodData(filePath As String) As Boolean
        Try
            If File.Exists(filePath) Then
                Dim lines() As String = File.ReadAllLines(filePath)
                For Each line In lines
                    If line.StartsWith("Mood Score:") Then
                        ' A saved line reads "Mood Score: 0.50", so parts(1) holds the number.
                        ' Both F2 and Double.Parse use the current culture, so files only load
                        ' back under the same culture. If several lines match, the last one wins.
                        Dim parts() As String = line.Split(":"c)
                        moodScore = Double.Parse(parts(1).Trim())
                    End If
                Next
                ' True is returned even when the file has no "Mood Score:" line, and moodScore
                ' then keeps its earlier value.
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Analyze sentiment trends
    Private Function AnalyzeTrends() As String
        Dim positiveCount As Integer = If(fanReactions.ContainsKey("Positive"), fanReactions("Positive"), 0)
        Dim negativeCount As Integer = If(fanReactions.ContainsKey("Negative"), fanReactions("Negative"), 0)

        Dim trend As String = "Neutral"
        ' Equal counts, including none at all, stay "Neutral".
        If positiveCount > negativeCount Then
            trend = "Positive Trend"
        ElseIf negativeCount > positiveCount Then
            trend = "Negative Trend"
        End If

        Return $"Trend Analysis: {trend} (Positive: {positiveCount}, Negative: {negativeCount})"
    End Function

    ' Provide a mood-based score for broadcast control decisions
    Private Function GetMoodScoreText() As String
        Return $"Current Mood Score: {moodScore:F2}"
    End Function

    ' Reset mood-based data
    Private Function ResetMoodData() As Boolean
        ' Leaves isTracking and the timer as they are.
        fanReactions.Clear()
        sensorData.Clear()
        moodScore = 0.0
        Return True
    End Function

    ' Fetch broadcast data from the social media stream
    Private Async Function AggregateBroadcastDataAsync(cancellationToken As Threading.CancellationToken) As Task(Of List(Of String))
        Dim broadcastData As New List(Of String)()
        Dim socialMediaStreamUrl As String = My.Settings.SocialMediaStreamUrl

        Try
            Using response As HttpResponseMessage = Await socialMediaStream.GetAsync(socialMediaStreamUrl, cancellationToken)
                If response.IsSuccessStatusCode Then
                    Dim data As String = Await response.Content.ReadAsStringAsync()
                    ' Process the incoming data and update the broadcastData list
                    ' Each non-empty line of the response is one item.
                    broadcastData = data.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).ToList()
                End If
            End Using
        Catch ex As OperationCanceledException
            ' Any other failure reaches the caller instead of passing as an empty result.
        End Try

        Return broadcastData
    End Function

    ' Predict mood from a weighted average of recent sensor data
    Private Function PredictMood(historicalData As Integer) As Double
        ' n must be between 1 and the number of stored samples. Otherwise 0.0 is returned, which
        ' looks the same as a real prediction of zero.
        If sensorData.Count < historicalData OrElse Not (historicalData > 0) Then
            Return 0.0 ' Avoid division by zero
        End If

        ' Weights are 1..n divided by n(n+1)/2, so they sum to 1 and the newest sample weighs
        ' most. For n = 4 the divisor is 10 and the weights are 0.1, 0.2, 0.3, 0.4.
        Dim weights As Double() = Enumerable.Range(1, historicalData).Select(Function(x) x / ((historicalData * (historicalData + 1)) / 2)).ToArray() ' Example weight calculation
        ' Takes the last n samples oldest first, so they line up with the ascending weights in the
        ' Zip below.
        Dim recentData As Double() = sensorData.Skip(sensorData.Count - historicalData).Take(historicalData).ToArray()

        ' Calculate weighted average for prediction
        Return recentData.Zip(weights, Function(d, w) d * w).Sum()
    End Function

    ' Queue a fan reaction log entry
    Private Sub LogFanReactions()
        Dim logQueue As New Queue(Of String)()
        Dim loggingPath As String = "fan_reactions.log"
        Dim logEntry As String = $"[{DateTime.UtcNow:O}] Positive: {If(fanReactions.ContainsKey("Positive"), fanReactions("Positive"), 0)}, Negative: {If(fanReactions.ContainsKey("Negative"), fanReactions("Negative"), 0)}"
        logQueue.Enqueue(logEntry)
        File.AppendAllLines(loggingPath, logQueue)
    End Sub

    ' Render heatmap data onto the PictureBox
    Private Sub RenderHeatmap(heatmapBox As PictureBox, heatmapData As Double(,))
        Dim heatmap As New Bitmap(heatmapBox.Width, heatmapBox.Height)

        Using g As Graphics = Graphics.FromImage(heatmap)
            g.Clear(Color.Black)

            Dim rows As Integer = heatmapData.GetLength(0)
            Dim cols As Integer = heatmapData.GetLength(1)

            Dim cellWidth As Double = heatmapBox.Width / cols
            Dim cellHeight As Double = heatmapBox.Height / rows

            For y As Integer = 0 To rows - 1
                For x As Integer = 0 To cols - 1
                    ' Values are clamped to [0, 1] and run from green at 0 to red at 1. For 0.25
                    ' the colour is R 64, G 191.
                    Dim intensity As Double = Math.Min(1.0, Math.Max(0.0, heatmapData(y, x)))
                    Dim cellColor As Color = Color.FromArgb(CInt(255 * intensity), CInt(255 * (1 - intensity)), 0)
                    Using cellBrush As New SolidBrush(cellColor)
                        ' CInt rounds positions and sizes, so neighbouring cells can overlap or
                        ' leave a one-pixel gap. An empty grid leaves the bitmap all black.
                        g.FillRectangle(cellBrush, CInt(x * cellWidth), CInt(y * cellHeight), CInt(cellWidth), CInt(cellHeight))
                    End Using
                Next
            Next
        End Using

        ' Update PictureBox with the heatmap
        ' The bitmap it replaces is disposed once the box no longer shows it.
        Dim previous As Image = heatmapBox.Image
        If heatmapBox.InvokeRequired Then
            ' Controls may only be touched on the thread that created them, so the bitmap is
            ' passed through Invoke.
            heatmapBox.Invoke(New Action(Of Bitmap)(Sub(image) heatmapBox.Image = image), heatmap)
        Else
            heatmapBox.Image = heatmap
        End If
        previous?.Dispose()
    End Sub

    ' Predict fan reactions (simplified example)
    Private Function PredictReactions(historicalDataPoints As Integer) As List(Of Double)
        Dim predictedReactions As New List(Of Double)()

        If fanReactions.Count = 0 Then
            Return predictedReactions ' Avoid processing when there are no reactions
        End If

        Dim totalReactions As Integer = fanReactions.Values.Sum()
        ' A positive reaction counts 1 and a negative one -1: the two shares are their parts of
        ' all reactions, so baseValue is the average reaction, from -1 to 1.
        Dim positiveShare As Double = If(fanReactions.ContainsKey("Positive"), fanReactions("Positive"), 0) / totalReactions
        Dim negativeShare As Double = If(fanReactions.ContainsKey("Negative"), fanReactions("Negative"), 0) / totalReactions
        ' Example of using historical data for base value
        Dim baseValue As Double = positiveShare - negativeShare
        Dim random As New Random()
        For i As Integer = 0 To historicalDataPoints - 1
            Dim noise As Double = (random.NextDouble() - 0.5) * 0.1
            ' A half sine wave from 0 up to 0.2 and back, plus noise within ±0.05.
            Dim pattern As Double = Math.Sin(i * Math.PI / historicalDataPoints) * 0.2
            predictedReactions.Add(Math.Min(1.0, Math.Max(-1.0, baseValue + noise + pattern)))
        Next
        Return predictedReactions
    End Function

    ' Export fan reactions based on mood data for historical or predictive analysis
    Private Sub ExportFanReactions(filePath As String)
        Dim dataPoints As String = String.Join(Environment.NewLine, fanReactions.Select(Function(r) $"{r.Key}: {r.Value}"))
        Try
            File.WriteAllText(filePath, dataPoints)
        Catch ex As Exception
            ' Export errors are shown to the user rather than rethrown.
            MessageBox.Show($"Error exporting fan reactions: {ex.Message}", "Export Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Friend Shared Function GetCachedResource(resourceKey As Integer) As Object
    End Function

    ' Receive broadcast updates over a WebSocket
    Private Async Function ReceiveBroadcastUpdatesAsync(socketUrl As Uri, cancellationToken As Threading.CancellationToken) As Task
        Using clientWebSocket As New ClientWebSocket()
            Await clientWebSocket.ConnectAsync(socketUrl, cancellationToken)

            ' Text longer than 4096 bytes arrives over several receives.
            Dim socketBuffer As New ArraySegment(Of Byte)(New Byte(4095) {})
            While clientWebSocket.State = WebSocketState.Open AndAlso Not cancellationToken.IsCancellationRequested
                Dim receiveResult As WebSocketReceiveResult = Await clientWebSocket.ReceiveAsync(socketBuffer, cancellationToken)
                If receiveResult.MessageType = WebSocketMessageType.Text Then
                    Dim updateData As New Object()
                ElseIf receiveResult.MessageType = WebSocketMessageType.Close Then
                    ' Replying to a Close frame ends the handshake, and the socket then leaves the
                    ' Open state, which ends the loop.
                    Await clientWebSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "Closing", cancellationToken)
                End If
            End While
        End Using
    End Function

    ' Retry an action with exponential backoff
    Private Sub RetryWithBackoff(action As Action, maxAttempts As Integer, delay As Integer)
        Dim attempts As Integer = 0
        Dim currentDelay As Integer = delay
        While True
            Try
                action.Invoke()
            Catch ex As Exception
                attempts += 1
                ' maxAttempts counts retries after the first call, so the action runs up to
                ' maxAttempts + 1 times. With delay 100 and 3 attempts the waits are 100, 200 and
                ' 400 ms.
                If attempts > maxAttempts Then
                    ' Throw rethrows the last failure with its stack trace kept.
                    Throw
                End If
                ' Thread.Sleep blocks the calling thread, so on the UI thread the form freezes
                ' during each wait.
                Thread.Sleep(currentDelay)
                currentDelay *= 2
                Continue While
            End Try
            Exit While
        End While
    End Sub

End Class
End Namespace

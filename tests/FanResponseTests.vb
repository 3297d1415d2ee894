Imports System.Windows.Forms
Imports FanResponse

Public Class FanResponseTests
    <Fact>
    Public Sub TrackingUpdatesTheMoodScoreUntilStopped()
        Using form As New FanResponseController()
            form.Show()
            ' The buttons are found by their captions and the status label by its control name, so
            ' renaming either breaks the test.
            Dim start = form.Controls.OfType(Of Button)().First(Function(b) b.Text = "Start Tracking")
            Dim [stop] = form.Controls.OfType(Of Button)().First(Function(b) b.Text = "Stop Tracking")
            Dim status = form.Controls("lblStatus")

            start.PerformClick()
            ' Pump.Until runs the message loop so the form's timer can tick, waiting up to 20
            ' seconds for the first positive reading.
            Assert.True(Pump.Until(Function() status.Text.Contains("Positive: 1,")))
            Dim lines = status.Text.Split({Environment.NewLine}, StringSplitOptions.None)
            ' The first status line holds the score; Double.Parse uses the current culture.
            Dim score = Double.Parse(lines(0).Replace("Current Mood Score: ", ""))
            Assert.InRange(score, 0.6, 1.0)
            Assert.Equal("Trend Analysis: Positive Trend (Positive: 1, Negative: 0)", lines(1))
            Assert.True(Pump.Until(Function() status.Text.Contains("Positive: 2,")))

            [stop].PerformClick()
            Dim stopped = status.Text
            ' The condition is always false, so this pumps for the full 6 seconds; the unchanged
            ' text proves the timer stopped.
            Pump.Until(Function() False, 6)
            Assert.Equal(stopped, status.Text)

            start.PerformClick()
            ' The count is back at 1 after a restart, so starting again resets the tallies.
            Assert.True(Pump.Until(Function() status.Text.Contains("Positive: 1,")))
            [stop].PerformClick()
        End Using
    End Sub
End Class

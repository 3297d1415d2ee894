Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Numerics
Imports CelebrationReplay

Public Class CelebrationReplayTests
    Implements IDisposable

    Private ReadOnly form As New CelebrationReplayForm()

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own form with avatars
    ''' already loading. The condition never holds, so the wait only runs out its 0.5 second limit
    ''' and lets the loading progress.
    ''' </summary>
    Public Sub New()
        form.BeginLoadingAvatars()
        Pump.Until(Function() False, 0.5)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the form in Dispose ends whatever replay or sound a test left running.
        form.Close()
    End Sub

    <Fact>
    Public Sub ReplayRunsToTheLastFrameAndStops()
        form.TriggerReplay()
        Assert.True(Pump.Until(Function() form.GetCurrentFrame() = 300, 60))
        ' After frame 300 is reached, the extra wait checks that the frame stays at 300 rather
        ' than wrapping or moving past it.
        Pump.Until(Function() False, 0.5)
        Assert.Equal(300, form.GetCurrentFrame())
    End Sub

    <Fact>
    Public Sub CheckDuringAReplayDoesNotRestartIt()
        form.TriggerReplay()
        Assert.True(Pump.Until(Function() form.GetCurrentFrame() >= 5))
        For i = 1 To 30
            Dim before = form.GetCurrentFrame()
            form.CheckForCelebration()
            ' A restart would send the frame back to 0, so a frame that never drops shows the
            ' running replay was left alone.
            Assert.True(form.GetCurrentFrame() >= before)
            Pump.Until(Function() False, 0.02)
        Next
    End Sub

    <Fact>
    Public Sub AvatarsArePlacedMovedAndReset()
        form.TriggerReplay()
        Dim start = form.GetAvatarPosition("Player1")
        ' TriggerReplay places the avatars at once, so their start positions can be read before
        ' any frame has run.
        Assert.Equal(New Vector3(200, 580, 0), start)
        Assert.Equal(New Vector3(600, 580, 0), form.GetAvatarPosition("Player3"))
        Assert.True(Pump.Until(Function() form.GetCurrentFrame() >= 10))
        ' Y grows downward in screen coordinates, so a smaller Y means Player1 has risen.
        Assert.True(form.GetAvatarPosition("Player1").Y < start.Y)

        form.ResetReplay()
        Assert.Equal(0, form.GetCurrentFrame())
        ' After a reset, a known player's position reads as Vector3.Zero.
        Assert.Equal(Vector3.Zero, form.GetAvatarPosition("Player1"))
    End Sub

    <Fact>
    Public Sub AvatarsAreAddedRemovedLoadedAndBlurred()
        Dim own As New Bitmap(10, 10)
        Assert.True(form.AddPlayerAvatar("Mine", own))
        ' A second avatar under a name already in use is refused and the first one is kept.
        Assert.False(form.AddPlayerAvatar("Mine", New Bitmap(2, 2)))
        form.ApplyBlurFilter("Mine")
        ' The original bitmap is disposed, and reading Width on a disposed Bitmap throws
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() own.Width) ' replaced by the blurred copy
        Assert.True(form.RemovePlayerAvatar("Mine"))
        Assert.False(form.RemovePlayerAvatar("Mine"))

        ' A white avatar of alpha 1 keeps its alpha when blurred, so the black scene shows through.
        Dim clear As New Bitmap(10, 10)
        Using g = Graphics.FromImage(clear)
            g.Clear(Color.FromArgb(1, Color.White))
        End Using
        form.AddPlayerAvatar("Clear", clear)
        form.TriggerReplay()
        form.ApplyBlurFilter("Clear")
        Using shot As New Bitmap(800, 600)
            form.DrawToBitmap(shot, New Rectangle(0, 0, 800, 600))
            Dim anchor = form.GetAvatarPosition("Clear")
            Assert.True(shot.GetPixel(CInt(anchor.X), CInt(anchor.Y) - 5).B < 128)
        End Using
        form.StopReplay()
        Assert.True(form.RemovePlayerAvatar("Clear"))

        Dim png As Byte()
        Using bmp As New Bitmap(4, 6), ms As New MemoryStream()
            bmp.Save(ms, Imaging.ImageFormat.Png)
            png = ms.ToArray()
        End Using
        ' The random port in 18000 to 18999 makes a clash with a port that is still held less
        ' likely.
        Dim port = 18000 + New Random().Next(1000)
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            ' GetContext runs once, so the listener answers only the first request.
            Dim serve = Threading.Tasks.Task.Run(Sub()
                                                     Dim ctx = listener.GetContext()
                                                     ctx.Response.OutputStream.Write(png, 0, png.Length)
                                                     ctx.Response.Close()
                                                 End Sub)
            Dim load = form.LoadCustomAvatarAsync("Custom", $"http://127.0.0.1:{port}/a.png")
            Assert.True(Pump.Until(Function() load.IsCompleted))
            Assert.True(load.Result)
        End Using
        ' The avatar loaded over HTTP holds the name "Custom", so adding another under it fails.
        Assert.False(form.AddPlayerAvatar("Custom", New Bitmap(1, 1)))
        ' The listener was disposed when the Using block ended, so this load cannot connect and
        ' must return False.
        Dim failed = form.LoadCustomAvatarAsync("Other", $"http://127.0.0.1:{port}/a.png")
        Assert.True(Pump.Until(Function() failed.IsCompleted))
        Assert.False(failed.Result)
    End Sub

    <Fact>
    Public Sub SoundsAreLoaded()
        Assert.True(form.PlayCelebrationSound("GoalCheer"))
        Assert.True(form.PlayCelebrationSound("CrowdRoar"))
        Assert.False(form.PlayCelebrationSound("Whistle"))
    End Sub

    <Fact>
    Public Sub EffectMathFollowsItsRules()
        form.TriggerReplay()
        Dim p1 = form.GetAvatarPosition("Player1")
        Assert.Equal(1.5F, form.CalculateAnimationSpeed("Player1", p1 + New Vector3(250, 0, 0)), 3)
        Assert.Equal(1.0F, form.CalculateAnimationSpeed("Nobody", p1))
        Assert.Equal(CByte(191), form.CalculateParticleAlpha("Player1", p1 + New Vector3(150, 0, 0)))
        ' Worked value: t = 0.25 gives 3t² − 2t³ = 0.1875 − 0.03125 = 0.15625, and scaling to the
        ' range 0 to 100 gives 15.625.
        Assert.Equal(15.625F, form.SmoothStep(0, 100, 0.25F), 3)
        ' Hue 120 with full saturation and value is pure green, which gives ARGB 255, 0, 255, 0.
        Assert.Equal(Color.FromArgb(255, 0, 255, 0).ToArgb(), form.HsvToRgb(120, 1, 1).ToArgb())
        Assert.Equal(0.0F, form.CalculateAngleBetweenPlayers("Player1", "Player2"), 3)
        ' Swapping the two players reverses the direction, so the angle moves from 0 to 180
        ' degrees.
        Assert.Equal(180.0F, form.CalculateAngleBetweenPlayers("Player2", "Player1"), 3)
        Assert.Equal(1.0F, form.GetRandomUnitVector().Length(), 3)

        form.InterpolateKeyFrames(300)
        Assert.Equal(New Vector3(400, 580, 0), form.GetAvatarPosition("Player1"))
        form.ComputeCircularOffsets(0)
        ' The offset at angle 0 lies along +X, so the X value 400 becomes 496, an offset of 96,
        ' and Y is unchanged.
        Assert.Equal(New Vector3(496, 580, 0), form.GetAvatarPosition("Player1"))
        ' Frame 250 is outside the window 100 to 200, so the positions stay as they were.
        form.SimulateConfetti(250, 100, 200) ' past the window
        Assert.Equal(New Vector3(496, 580, 0), form.GetAvatarPosition("Player1"))
        form.SimulateConfetti(110, 100, 200)
        Assert.NotEqual(New Vector3(496, 580, 0), form.GetAvatarPosition("Player1"))
        Pump.Until(Function() False, 0.5) ' lets the replay's sounds finish
    End Sub

    <Fact>
    Public Sub EffectsDrawOntoABitmap()
        form.TriggerReplay()
        Using bmp As New Bitmap(800, 600), g = Graphics.FromImage(bmp)
            form.DrawShadows(g)
            ' The DrawShadows call is drawn onto a fresh transparent bitmap, so this pixel's alpha
            ' of 100 comes from the shadow alone.
            Assert.Equal(100, bmp.GetPixel(200, 580).A) ' the shadow sits at the avatar's anchor
            form.DrawTrailEffect(g, 7)
            form.DrawGlowEffect(g, "Player1")
            form.DrawParticleEffect(g, 150)
            form.DrawCelebrationMessage(g, 60)
            form.DrawProgressBar(g, 0.5F)
            form.AnimateRainbowColors(30)
        End Using
        Pump.Until(Function() False, 0.5)
    End Sub
End Class

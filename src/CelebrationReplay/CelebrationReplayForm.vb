' Runs a fixed-length goal celebration replay in a Windows Forms window. A UI timer advances a
' frame counter about thirty times a second, nudges each avatar's position and invalidates the
' form, so the Paint handler redraws the background, frame counter, avatars and fading gold
' particles. Avatar bitmaps and their positions live in two dictionaries keyed by player id.
' Positions are filled only when ResetAvatarPositions runs at trigger time, and only ids present
' in both dictionaries are drawn. TriggerReplay starts the timer and the sounds, and the tick
' handler stops the timer once the counter reaches the frame total. The other public methods are
' motion, colour and drawing helpers over the same two dictionaries, and most motion helpers add
' an offset to the current position, so repeated calls accumulate.
Namespace CelebrationReplay
Public Class CelebrationReplayForm : Inherits Form

    ''' <summary>
    ''' Bitmaps keyed by player id. The same keys drive avatarPositions, and an id missing from
    ''' either dictionary is skipped when drawing.
    ''' </summary>
    Private playerAvatars As Dictionary(Of String, Bitmap)
    Private celebrationSounds As Dictionary(Of String, System.Media.SoundPlayer)
    ''' <summary>
    ''' Advances by one per tick from 0. It is also read by the paint code to fade particles and
    ''' label the overlay.
    ''' </summary>
    Private currentReplayFrame As Integer
    Private totalReplayFrames As Integer
    ''' <summary>
    ''' Set by TriggerReplay and cleared by StopReplay. CheckForCelebration reads it so a running
    ''' replay is not restarted.
    ''' </summary>
    Private isCelebrationActive As Boolean
    ''' <summary>
    ''' Bottom-centre anchor of each avatar in client pixels, with Y growing downward. Z is carried
    ''' along but never used for drawing.
    ''' </summary>
    Private avatarPositions As Dictionary(Of String, Vector3)
    Private replayTimer As Timer

    Private Sub InitializeReplayState()
        ' Both dictionaries must exist before the constructor wires the timer and paint handlers,
        ' because those handlers read them.
        Me.playerAvatars = New Dictionary(Of String, Bitmap)()
        Me.celebrationSounds = New Dictionary(Of String, System.Media.SoundPlayer)()
        ' The two sounds are short WAV files shipped beside the program in Sounds/.
        For Each soundName In {"GoalCheer", "CrowdRoar"}
            Me.celebrationSounds.Add(soundName, New System.Media.SoundPlayer(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sounds", soundName & ".wav")))
        Next
        Me.avatarPositions = New Dictionary(Of String, Vector3)()
        Me.currentReplayFrame = 0
        Me.totalReplayFrames = 300 ' Assuming 10 seconds at 30 fps
    End Sub

    Public Sub New()
        InitializeReplayState()
        InitializeReplayTimer()
        ' The handler is attached only after InitializeReplayTimer has created the timer; before
        ' that the field is Nothing.
        AddHandler replayTimer.Tick, AddressOf OnReplayTimerTick
        AddHandler Me.Paint, AddressOf OnReplayPaint
        ' ResetAvatarPositions reads ClientSize at trigger time, so a later resize changes where
        ' the next replay places the avatars.
        ClientSize = New Size(800, 600)
    End Sub

    ' Private Methods
    Private Sub InitializeReplayTimer()
        Me.replayTimer = New Timer()
        ' Because the tick handler takes an EventArgs, this is the Windows Forms timer, whose
        ' ticks run on the UI thread. 300 frames at 33 ms last about 9.9 seconds.
        Me.replayTimer.Interval = 33 ' Approximately 30 fps
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, so a second call, or a call after AddPlayerAvatar
    ''' has used one of these ids, raises an ArgumentException.
    ''' </summary>
    Private Sub LoadPlayerAvatars()
        ' Load default avatar bitmaps
        playerAvatars.Add("Player1", CreateDefaultAvatar(Color.Red))
        playerAvatars.Add("Player2", CreateDefaultAvatar(Color.Blue))
        playerAvatars.Add("Player3", CreateDefaultAvatar(Color.Green))
    End Sub

    Private Function CreateDefaultAvatar(c As Color) As Bitmap
        ' Create a simple default avatar bitmap
        Dim avatar As New Bitmap(100, 150)
        Using g As Graphics = Graphics.FromImage(avatar)
            g.Clear(Color.Transparent)
            Using brush As New SolidBrush(c)
                g.FillEllipse(brush, 25, 10, 50, 50) ' Head
                g.FillRectangle(brush, 40, 60, 20, 80) ' Body
            End Using
        End Using
        Return avatar
    End Function

    Public Sub TriggerReplay()
        currentReplayFrame = 0
        isCelebrationActive = True
        ' Positions are rebuilt from the bitmaps that exist now, so avatars loaded after this call
        ' stay invisible until the next trigger.
        ResetAvatarPositions()
        ' This is an Async Sub, so it returns at its first Await and the timer starts while the
        ' sounds play.
        PlayCelebrationSounds()
        replayTimer.Start()
    End Sub

    Private Sub ResetAvatarPositions()
        avatarPositions.Clear()
        ' Each loaded avatar stands on the floor of the client area (positions are bottom-centre
        ' anchors), spread evenly across the width.
        Dim ids = playerAvatars.Keys.ToList()
        For i As Integer = 0 To ids.Count - 1
            ' With three avatars and an 800 × 600 client area, this places anchors at x = 200, 400
            ' and 600 with y = 580, and the bitmaps then span y 430 to 580.
            avatarPositions(ids(i)) = New Vector3(ClientSize.Width * (i + 1) / (ids.Count + 1), ClientSize.Height - 20, 0)
        Next
    End Sub

    Private Async Sub PlayCelebrationSounds()
        ' PlaySync blocks until a sound finishes, so running both calls on a worker thread plays
        ' the cheer and then the roar in sequence without stalling the UI.
        Await Task.Run(Sub()
                           If celebrationSounds.ContainsKey("GoalCheer") Then
                               celebrationSounds("GoalCheer").PlaySync()
                           End If
                           If celebrationSounds.ContainsKey("CrowdRoar") Then
                               celebrationSounds("CrowdRoar").PlaySync()
                           End If
                       End Sub)
    End Sub

    Private Sub OnReplayTimerTick(sender As Object, e As EventArgs)
        ' This check comes before the update, so frames 0 to 299 are animated and the 301st tick
        ' stops the replay with the counter left at 300.
        If currentReplayFrame >= totalReplayFrames Then
            StopReplay()
            Return
        End If

        ' Update positions based on key frame data
        UpdateAvatarPositions(currentReplayFrame)

        ' Increment frame counter
        currentReplayFrame += 1

        ' Trigger repaint
        Invalidate()
    End Sub

    Private Sub UpdateAvatarPositions(frame As Integer)
        ' The step is -2 × sin(0.1 × frame) pixels. At frame 15 it is about -2.0, which moves the
        ' avatar up the screen.
        Dim interpolationFactor As Single = 0.1F
        Dim amplitude As Single = 20.0F

        For Each playerId In avatarPositions.Keys.ToList()
            Dim pos = avatarPositions(playerId)
            ' Each frame's step is a sine of the frame, so the avatars hop up to about 2 × amplitude
            ' and back down over a cycle of about 63 frames.
            avatarPositions(playerId) = pos + New Vector3(0, -amplitude * interpolationFactor * CSng(Math.Sin(frame * interpolationFactor)), 0)
        Next
    End Sub

    Public Sub StopReplay()
        ' The frame counter and positions are kept, so the repaint still shows the last frame. At
        ' frame 300 the particles have alpha 0.
        replayTimer.Stop()
        isCelebrationActive = False
        Invalidate()
    End Sub

    Private Sub OnReplayPaint(sender As Object, e As PaintEventArgs)
        Dim g As Graphics = e.Graphics

        ' Clear background
        g.Clear(Color.Black)

        ' Draw overlay
        DrawOverlay(g, currentReplayFrame)

        ' Draw avatars
        DrawAvatars(g)

        ' Draw particles
        DrawParticles(g, currentReplayFrame)
    End Sub

    Private Sub DrawInstructions(g As Graphics)
        Using font = New Font("Arial", 24, FontStyle.Bold)
            Dim message As String = "Point your phone at a goal replay to see celebrations!"
            Dim size As SizeF = g.MeasureString(message, font)
            g.DrawString(message, font, Brushes.White, (ClientSize.Width - size.Width) / 2, (ClientSize.Height - size.Height) / 2)
        End Using
    End Sub

    Private Sub DrawOverlay(g As Graphics, frame As Integer)
        Using overlayBrush = New SolidBrush(Color.FromArgb(50, 0, 0, 0))
            g.FillRectangle(overlayBrush, 0, 0, ClientSize.Width, ClientSize.Height)
        End Using
        Using font = New Font("Arial", 16)
            g.DrawString($"Replay Frame: {frame}/{totalReplayFrames}", font, Brushes.Yellow, 10, 10)
        End Using
    End Sub

    Private Sub DrawAvatars(g As Graphics)
        For Each entry In avatarPositions
            Dim playerId = entry.Key
            Dim pos = entry.Value

            If playerAvatars.ContainsKey(playerId) Then
                Dim avatar = playerAvatars(playerId)
                Dim x As Integer = CInt(pos.X - avatar.Width / 2)
                Dim y As Integer = CInt(pos.Y - avatar.Height)
                g.DrawImage(avatar, x, y, avatar.Width, avatar.Height)
            End If
        Next
    End Sub

    Private Sub DrawParticles(g As Graphics, frame As Integer)
        ' Seeding with the frame gives the same 50 particles for every repaint of that frame, and
        ' a new scatter on the next frame.
        Dim rand As New Random(frame)
        For i As Integer = 1 To 50
            Dim x As Integer = rand.Next(ClientSize.Width)
            Dim y As Integer = rand.Next(ClientSize.Height)
            Dim size As Integer = rand.Next(2, 6)
            ' The alpha falls linearly over the replay. Frame 0 gives 255, frame 150 gives 127.5,
            ' which CByte rounds to even as 128, and frame 300 gives 0.
            Dim alpha As Byte = CByte(255 * (1 - (frame / totalReplayFrames)))

            Using particleBrush = New SolidBrush(Color.FromArgb(alpha, Color.Gold))
                g.FillEllipse(particleBrush, x, y, size, size)
            End Using
        Next
    End Sub

    ' Public Methods
    Public Function GetCurrentFrame() As Integer
        Return currentReplayFrame
    End Function

    Public Function GetTotalFrames() As Integer
        Return totalReplayFrames
    End Function

    Public Function GetAvatarPosition(playerId As String) As Vector3
        ' An unknown id returns Vector3.Zero, which cannot be told apart from an avatar actually
        ' placed at the origin.
        If avatarPositions.ContainsKey(playerId) Then
            Return avatarPositions(playerId)
        End If
        Return Vector3.Zero
    End Function

    Public Function AddPlayerAvatar(playerId As String, avatar As Bitmap) As Boolean
        If playerAvatars.ContainsKey(playerId) Then
            Return False
        End If
        ' No position is created here, so the new avatar appears only after the next TriggerReplay
        ' rebuilds positions.
        playerAvatars.Add(playerId, avatar)
        Return True
    End Function

    Public Function RemovePlayerAvatar(playerId As String) As Boolean
        ' The bitmap is not disposed, and any position entry for the id remains, but DrawAvatars
        ' skips it because the bitmap lookup fails.
        Return playerAvatars.Remove(playerId)
    End Function

    Public Function PlayCelebrationSound(soundName As String) As Boolean
        If celebrationSounds.ContainsKey(soundName) Then
            ' SoundPlayer.Play returns at once and plays on its own, so True means playback was
            ' started, not that it finished.
            celebrationSounds(soundName).Play()
            Return True
        End If
        Return False
    End Function

    Public Function ShouldTriggerCelebration() As Boolean
        Dim rand As New Random()
        Return rand.NextDouble() > 0.7 ' 30% chance to trigger celebration
    End Function

    Public Sub CheckForCelebration()
        ' The flag is tested first, so AndAlso skips the random draw while a replay is running.
        If Not isCelebrationActive AndAlso ShouldTriggerCelebration() Then
            TriggerReplay()
        End If
    End Sub

    Public Sub StopCelebration()
        StopReplay()
    End Sub

    Public Sub ResetReplay()
        ' After StopReplay, this clears positions, so the next paint shows no avatars and the
        ' overlay reads 0 of the total.
        StopReplay()
        currentReplayFrame = 0
        avatarPositions.Clear()
        Invalidate()
    End Sub

    Public Async Sub BeginLoadingAvatars()
        ' LoadPlayerAvatars runs on a worker thread, and because this is an Async Sub, its
        ' exceptions, such as a duplicate key, are not returned to the caller.
        Await Task.Run(Sub() LoadPlayerAvatars())
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The base handler runs first. The timer and sounds are then stopped, even if a handler
        ' set e.Cancel.
        MyBase.OnFormClosing(e)
        replayTimer.Stop()
        For Each sound In celebrationSounds.Values
            sound.Stop()
        Next
    End Sub

    Public Function CalculateAnimationSpeed(playerId As String, position As Vector3) As Single
        Dim lastPosition As Vector3 = Vector3.Zero
        If avatarPositions.TryGetValue(playerId, lastPosition) Then
            Dim distance As Single = Vector3.Distance(position, lastPosition)
            ' The speed falls from 2.0 at distance 0 to 1.0 at 500 pixels and is held at 0.5 from
            ' 750 onward. An unknown id gets 1.0.
            Return Math.Max(0.5F, 2.0F - distance / 500.0F)
        End If
        Return 1.0F
    End Function

    Public Sub ComputeCircularOffsets(frame As Integer)
        ' The constant is π/180. Frame 0 adds (96, 0) and frame 90 adds about (0, 8), an ellipse
        ' that is wide in X and flat in Y.
        Dim angle As Single = (frame Mod 360) * 0.017453292519943295 ' Convert degrees to radians
        For Each playerId In avatarPositions.Keys.ToList()
            ' Despite the name, this is the current position, so each call adds to the previous
            ' offset instead of circling a fixed centre.
            Dim initialPosition = avatarPositions(playerId)
            Dim wideOffset As Single = CSng(Math.Cos(angle) * 96)
            Dim narrowOffset As Single = CSng(Math.Sin(angle) * 8)
            avatarPositions(playerId) = initialPosition + New Vector3(wideOffset, narrowOffset, 0)
        Next
    End Sub

    Public Function GenerateParticlePositions(frame As Integer, particleCount As Integer) As List(Of PointF)
        Dim particlePositions As New List(Of PointF)(particleCount)
        ' The same frame always yields the same base points. The sine and cosine term then shifts
        ' point i by up to 10 pixels along a phase unique to that index.
        Dim rand As New Random(frame)

        For i As Integer = 1 To particleCount
            Dim x As Single = CSng(rand.NextDouble() * ClientSize.Width)
            Dim y As Single = CSng(rand.NextDouble() * ClientSize.Height)

            ' Offset each particle along a sine and cosine wave for more natural movement
            Dim noiseX As Single = CSng(10 * Math.Sin(frame * 0.1 + i))
            Dim noiseY As Single = CSng(10 * Math.Cos(frame * 0.1 + i))

            particlePositions.Add(New PointF(x + noiseX, y + noiseY))
        Next

        Return particlePositions
    End Function

    Public Sub DrawParticleEffect(g As Graphics, frame As Integer)
        ' Draw particle effect for current frame
        Dim particlePositions = GenerateParticlePositions(frame, 60)
        ' At frame 150 of 300 this is 128. Each later particle is 4 lower, so from index 32 on,
        ' particles are clamped to 0 and not visible.
        Dim alpha As Integer = CInt(255 * (1 - frame / totalReplayFrames))
        For i As Integer = 0 To particlePositions.Count - 1
            ' Math.Max keeps the value at 0 or above, so frames past the total, where alpha turns
            ' negative, do not reach FromArgb with a negative value.
            Dim particleAlpha As Integer = Math.Max(0, alpha - i * 4)
            Dim particleSize As Single = 4.0F
            Using particleBrush = New SolidBrush(Color.FromArgb(particleAlpha, Color.Orange))
                g.FillEllipse(particleBrush, particlePositions(i).X, particlePositions(i).Y, particleSize, particleSize)
            End Using
        Next
    End Sub

    Public Function SmoothInterpolate(start As Vector3, finish As Vector3, factor As Single) As Vector3
        ' Interpolates position using cubic interpolation for smoother motion
        Dim t As Single = Math.Min(Math.Max(factor, 0.0F), 1.0F)
        ' This is smoothstep. t = 0.25 gives 0.15625, t = 0.5 gives 0.5, and the curve's slope is
        ' zero at both ends.
        Dim smoothT As Single = t * t * (3 - 2 * t)
        Return start + (finish - start) * smoothT
    End Function

    Public Sub InterpolateKeyFrames(frame As Integer)
        ' Interpolate between key frames for smooth animations
        ' For example, frame 150 of 300 gives 0.5.
        Dim interpolationFactor As Single = CSng(frame / totalReplayFrames)

        Dim keyFrameAPositions As New Dictionary(Of String, Vector3)()
        Dim keyFrameBPositions As New Dictionary(Of String, Vector3)()

        For Each playerId In avatarPositions.Keys.ToList()
            ' Key frame A is where the avatar stands now, key frame B the centre of the client area
            ' at the same height.
            keyFrameAPositions(playerId) = avatarPositions(playerId)
            ' Key frame A is overwritten with the current position on every call, so repeated
            ' calls move each avatar a further share of the remaining gap. For example, an avatar
            ' at x = 200 in an 800-wide client area, at frame 150, goes to x = 300.
            keyFrameBPositions(playerId) = New Vector3(ClientSize.Width / 2.0F, avatarPositions(playerId).Y, 0)
            If keyFrameAPositions.ContainsKey(playerId) AndAlso keyFrameBPositions.ContainsKey(playerId) Then
                ' Interpolate between two key frames
                avatarPositions(playerId) = SmoothInterpolate(keyFrameAPositions(playerId), keyFrameBPositions(playerId), interpolationFactor)
            End If
        Next
    End Sub

    Public Function GetProgressColor(t As Single) As Color
        ' Returns a color interpolated from green to red based on t (0.0 to 1.0)
        Dim clampedT As Single = Math.Min(Math.Max(t, 0.0F), 1.0F)
        ' t = 0.5 gives 127.5, which CInt rounds to even as 128, so both red and green are 128 at
        ' the midpoint.
        Dim red As Integer = CInt(255 * clampedT)
        Dim green As Integer = CInt(255 * (1 - clampedT))
        Dim blue As Integer = 128 ' Constant blue value for simplicity
        Return Color.FromArgb(255, red, green, blue)
    End Function

    Public Sub DrawGlowEffect(g As Graphics, playerId As String)
        ' Draw a glow effect around the specified player's avatar
        If Not avatarPositions.ContainsKey(playerId) OrElse Not playerAvatars.ContainsKey(playerId) Then
            Return
        End If

        Dim pos = avatarPositions(playerId)
        Dim avatar = playerAvatars(playerId)
        Dim centerX As Single = pos.X
        ' The glow is centred halfway up the bitmap, because the anchor is its bottom edge.
        Dim centerY As Single = pos.Y - avatar.Height / 2
        ' This value is used as the ellipse's diameter: 150 pixels for a 100-pixel-wide avatar.
        Dim radius As Single = avatar.Width * 1.5F

        Using glowPath As New Drawing2D.GraphicsPath()
            glowPath.AddEllipse(centerX - radius / 2, centerY - radius / 2, radius, radius)

            Using brush As New Drawing2D.PathGradientBrush(glowPath)
                brush.CenterColor = Color.FromArgb(180, Color.Yellow)
                ' The gradient runs from 180-alpha yellow at the centre to fully transparent at
                ' the rim.
                brush.SurroundColors = New Color() {Color.FromArgb(0, Color.Transparent)}

                g.FillEllipse(brush, centerX - radius / 2, centerY - radius / 2, radius, radius)
            End Using
        End Using
    End Sub

    Public Async Function LoadCustomAvatarAsync(avatarId As String, url As String) As Task(Of Boolean)
        ' Asynchronously load a custom avatar from a URL
        Try
            Using client As New System.Net.Http.HttpClient()
                Dim imageBytes As Byte() = Await client.GetByteArrayAsync(url)

                Using ms As New IO.MemoryStream(imageBytes), decoded As New Bitmap(ms)
                    ' A copy, because a Bitmap read from a stream needs the stream for as long as
                    ' it lives, and this one is closed below.
                    Dim image As New Bitmap(decoded)
                    If playerAvatars.ContainsKey(avatarId) Then
                        ' The old bitmap is disposed before it is replaced, so callers must not
                        ' keep using a reference to it.
                        playerAvatars(avatarId).Dispose()
                        playerAvatars(avatarId) = image
                    Else
                        playerAvatars.Add(avatarId, image)
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            ' Any failure, whether network, decoding or a bad URL, is reported only as False, and
            ' the dictionary is then left unchanged.
            Return False
        End Try
    End Function

    Public Sub ApplyBlurFilter(avatarId As String)
        ' Apply a blur filter to the specified avatar
        If Not playerAvatars.ContainsKey(avatarId) Then
            Return
        End If

        Dim original = playerAvatars(avatarId)
        ' Only interior pixels are written below, so the one-pixel border of the result keeps the
        ' new bitmap's initial contents. Bitmaps narrower or shorter than 3 pixels come out with
        ' no pixels written.
        Dim filtered As New Bitmap(original.Width, original.Height)

        ' Kernel for blur effect (1/16 weights for a 3x3 kernel)
        Dim blurMatrix As Single(,) = {
            {0.0625F, 0.125F, 0.0625F},
            {0.125F, 0.25F, 0.125F},
            {0.0625F, 0.125F, 0.0625F}
        }

        For x As Integer = 1 To original.Width - 2
            For y As Integer = 1 To original.Height - 2
                Dim rSum As Single = 0, gSum As Single = 0, bSum As Single = 0
                Dim aSum As Single = 0

                ' Calculate weighted sum for each color channel
                For i As Integer = -1 To 1
                    For j As Integer = -1 To 1
                        Dim pixel As Color = original.GetPixel(x + i, y + j)
                        ' The weights sum to 1, so a flat region keeps its value. An opaque pixel
                        ' with one transparent neighbouring column gets alpha 255 × 0.75, which is
                        ' 191.
                        Dim weight As Single = blurMatrix(i + 1, j + 1)

                        rSum += pixel.R * weight
                        gSum += pixel.G * weight
                        bSum += pixel.B * weight
                        aSum += pixel.A * weight
                    Next
                Next

                ' Scale sums to be within 0-255 and set the blurred pixel
                Dim blurred As Color = Color.FromArgb(
                    Math.Min(255, CInt(aSum)),
                    Math.Min(255, CInt(rSum)),
                    Math.Min(255, CInt(gSum)),
                    Math.Min(255, CInt(bSum))
                )
                filtered.SetPixel(x, y, blurred)
            Next
        Next

        ' The original is disposed and the slot now holds the blurred copy, so repeated calls blur
        ' further.
        playerAvatars(avatarId).Dispose()
        playerAvatars(avatarId) = filtered
    End Sub

    Public Function CalculateAngleBetweenPlayers(firstPlayerId As String, secondPlayerId As String) As Single
        If Not avatarPositions.ContainsKey(firstPlayerId) OrElse Not avatarPositions.ContainsKey(secondPlayerId) Then
            Return 0.0F
        End If

        Dim firstPos = avatarPositions(firstPlayerId)
        Dim secondPos = avatarPositions(secondPlayerId)

        Dim deltaX As Single = secondPos.X - firstPos.X
        Dim deltaY As Single = secondPos.Y - firstPos.Y

        ' Screen Y grows downward, so the angle turns clockwise on screen. A second player to the
        ' right gives 0, below gives 90, to the left 180 and above 270, after negative results are
        ' shifted into 0–360.
        Dim angle As Single = CSng(Math.Atan2(deltaY, deltaX) * 180 / Math.PI)

        Return If(angle < 0, angle + 360, angle)
    End Function

    Public Sub UpdateSwirlPositions(frame As Integer)
        Dim radius As Single = 50.0F
        Dim angularSpeed As Single = 0.15F

        For Each playerId In avatarPositions.Keys.ToList()
            Dim centerPos = avatarPositions(playerId)
            ' This adds to the current position on every call, so positions drift instead of
            ' orbiting a fixed point. The pattern repeats about every 42 frames.
            avatarPositions(playerId) = centerPos + New Vector3(radius * CSng(Math.Cos(frame * angularSpeed)), radius * CSng(Math.Sin(frame * angularSpeed)), 0)
        Next
    End Sub

    Public Function CalculateParticleAlpha(playerId As String, playerPosition As Vector3) As Byte
        ' Calculate the alpha value for the particle effect based on the distance between avatar and player
        Dim avatarPos As Vector3
        If Not avatarPositions.TryGetValue(playerId, avatarPos) Then
            Return 255 ' Avatar not found, set alpha to default
        End If

        Dim distance As Single = Vector3.Distance(playerPosition, avatarPos)

        Dim maxDistance As Single = 600.0F

        ' Calculate alpha based on distance, with closer avatars having higher alpha (more visible)
        Dim alphaFactor As Single = 1.0F - Math.Min(distance / maxDistance, 1.0F)
        Return CByte(255 * alphaFactor)
    End Function

    Public Sub UpdateCircularPositions(frame As Integer)
        Dim amplitude As Single = 40.0F
        Dim totalFrames As Integer = 60
        ' Frame 15 gives 0.25, so the offset added is (0, 40). Like the other motion helpers, it
        ' accumulates across calls.
        Dim angle As Single = (frame Mod totalFrames) / totalFrames
        For Each playerId In avatarPositions.Keys.ToList()
            Dim centerPos = avatarPositions(playerId)
            ' angle is the fraction of the 60-frame cycle, so one cycle is a full circle.
            avatarPositions(playerId) = centerPos + New Vector3(amplitude * CSng(Math.Cos(angle * 2 * Math.PI)), amplitude * CSng(Math.Sin(angle * 2 * Math.PI)), 0)
        Next
    End Sub

    Public Function GenerateRandomOffset(frame As Integer, maxDistance As Single) As Vector3
        Dim rand As New Random(frame)
        ' Each component lies between -maxDistance and +maxDistance, and the same frame always
        ' gives the same vector.
        Dim randX As Single = CSng((rand.NextDouble() - 0.5) * 2.0 * maxDistance)
        Dim randY As Single = CSng((rand.NextDouble() - 0.5) * 2.0 * maxDistance)
        Dim randZ As Single = CSng((rand.NextDouble() - 0.5) * 2.0 * maxDistance)
        Return New Vector3(randX, randY, randZ)
    End Function

    Public Sub ExplodeAvatars(frame As Integer, totalFrames As Integer)
        ' Start exploding avatars from their last known positions
        If frame > totalFrames Then
            ' Can't explode beyond the replay duration, so return early
            Return
        End If
        ' The amplitude shrinks linearly: 10 at frame 0, 5 at frame 150 of 300, and 0 at the final
        ' frame.
        Dim amplitude As Single = 10.0F * (1 - frame / totalFrames)

        For Each playerId In avatarPositions.Keys.ToList()
            Dim pos = avatarPositions(playerId)
            ' The seed depends only on the frame, so every avatar gets the same offset on a given
            ' frame and the group moves together.
            Dim explosionVector As Vector3 = GenerateRandomOffset(frame, amplitude)
            avatarPositions(playerId) = pos + explosionVector
        Next
    End Sub

    Public Function BlendColors(a As Color, b As Color, t As Single) As Color
        ' Interpolate between two colors by the given factor
        Return Color.FromArgb(CInt(a.A * (1 - t) + b.A * t), CInt(a.R * (1 - t) + b.R * t), CInt(a.G * (1 - t) + b.G * t), CInt(a.B * (1 - t) + b.B * t))
    End Function

    Public Sub DrawTrailEffect(g As Graphics, frame As Integer)
        ' Draw a trail effect behind each avatar based on their last known positions
        Dim trailSize As Single = 60.0F
        Dim amplitude As Single = 0.1F
        ' The trail alpha swings between 0 and 255 and back about every 63 frames. Frame 0 gives
        ' 127.5, which rounds to 128.
        Dim trailAlpha As Integer = CInt(127.5 * (1 + Math.Sin(frame * amplitude)))

        For Each playerId In avatarPositions.Keys
            If playerAvatars.ContainsKey(playerId) Then
                Dim pos = avatarPositions(playerId)
                Dim avatar = playerAvatars(playerId)

                Dim x As Single = pos.X
                Dim y As Single = pos.Y - avatar.Height / 2

                Using trailBrush = New SolidBrush(Color.FromArgb(trailAlpha, Color.Cyan))
                    g.FillEllipse(trailBrush, x - trailSize / 2, y - trailSize / 2, trailSize, trailSize)
                End Using
            End If
        Next
    End Sub

    Public Function GetBreathingScale(frame As Integer) As Single
        Dim amplitude As Single = 0.05F
        Dim baseScale As Single = 1.1F
        ' The scale stays between 1.05 and 1.15 and repeats about every 63 frames.
        Return baseScale + amplitude * CSng(Math.Sin(frame * 0.1))
    End Function

    Public Sub ApplyScaleAnimation(frame As Integer)
        For Each playerId In avatarPositions.Keys.ToList()
            Dim scale As Single = GetBreathingScale(frame + playerId.GetHashCode())
            Dim pos = avatarPositions(playerId)
            ' The whole position vector is multiplied, so each anchor moves away from the client
            ' area's top-left corner by 5 to 15 percent per call. The bitmaps are not resized.
            avatarPositions(playerId) = pos * scale
        Next
    End Sub

    Public Function GetRandomCelebrationMessage() As String
        ' Return a random celebration message
        Dim messages() As String = {"Goal!!!", "What a strike!", "Unbelievable!", "Fan favorite!", "Legend in the making!", "Epic celebration!", "Crowd goes wild!", "History made!"}
        ' A fresh unseeded Random is used on each call, so a message is chosen anew every time.
        Dim rand As New Random()
        Return messages(rand.Next(messages.Length))
    End Function

    Public Sub DrawCelebrationMessage(g As Graphics, frame As Integer)
        ' Draw a celebration message that fades out over each 120-frame cycle
        Dim message As String = GetRandomCelebrationMessage()
        Dim rand As New Random(frame)
        ' The client area must be wider than 300 and taller than 150 pixels, or Next gets a
        ' minimum above its maximum and throws.
        Dim xPos As Integer = rand.Next(100, ClientSize.Width - 200)
        Dim yPos As Integer = rand.Next(50, ClientSize.Height - 100)

        Using font = New Font("Segoe UI", 24, FontStyle.Bold)
            ' Frame 60 gives 128, halfway through the fade, and frame 120 starts again at 255.
            Dim alpha As Integer = CInt(255 * (1.0 - (frame Mod 120) / 120.0))
            Using textBrush = New SolidBrush(Color.FromArgb(alpha, Color.LimeGreen))
                g.DrawString(message, font, textBrush, xPos, yPos)
            End Using
        End Using
    End Sub

    Public Function GetRandomUnitVector() As Vector3
        Dim rand As New Random()
        Return Vector3.Normalize(New Vector3(CSng(rand.NextDouble() - 0.5), CSng(rand.NextDouble() - 0.5), CSng(rand.NextDouble() - 0.5)))
    End Function

    Public Sub SimulateConfetti(currentFrame As Integer, startFrame As Integer, endFrame As Integer)
        Dim gravity As Single = 9.8F
        Dim particleLifetime As Single = 80.0F ' Duration each particle is alive
        Dim initialVelocity As Single = 50.0F

        ' Calculate interpolation factor
        Dim t As Single = CSng((currentFrame - startFrame) / (endFrame - startFrame))
        If t < 0.0F OrElse t > 1.0F Then
            ' Skip frames outside of the current keyframe bounds
            Return
        End If

        ' Because the gravity term is scaled by endFrame, at t = 1 with an end of 300 this is 50 -
        ' 1470 = -1420, so the avatars are pushed 1420 pixels down by the final call.
        Dim interpolatedLifetime As Single = initialVelocity * t - 0.5F * gravity * t * t * endFrame

        For Each playerId In avatarPositions.Keys.ToList()
            Dim pos = avatarPositions(playerId)
            avatarPositions(playerId) = pos + New Vector3(0, -interpolatedLifetime, 0)
        Next
    End Sub

    Public Function GetProjectedPosition(playerId As String, lookAtPosition As Vector3) As PointF
        ' Return the 2D position of an avatar relative to a given 3D point, taking depth into account
        Dim avatarPos As Vector3
        If Not avatarPositions.TryGetValue(playerId, avatarPos) Then
            ' Avatar not found, return empty point
            Return PointF.Empty
        End If

        Dim direction As Vector3 = Vector3.Normalize(avatarPos - lookAtPosition)

        Dim scaleFactor As Single = 15.0F
        Dim offsetX As Single = direction.X * scaleFactor
        ' An avatar directly right of the look-at point moves 15 pixels right. One directly below
        ' moves only 7.5 pixels down, because Y is halved.
        Dim offsetY As Single = direction.Y * scaleFactor * 0.5F

        Return New PointF(avatarPos.X + offsetX, avatarPos.Y + offsetY)
    End Function

    Public Sub DrawShadows(g As Graphics)
        ' Draw a shadow effect underneath each avatar
        For Each playerId In avatarPositions.Keys
            If playerAvatars.ContainsKey(playerId) Then
                Dim pos = avatarPositions(playerId)
                Dim shadowPosition As New PointF(pos.X, pos.Y)
                Dim shadowWidth As Single = 80.0F
                Dim shadowHeight As Single = 30.0F

                Using shadowBrush = New SolidBrush(Color.FromArgb(100, 0, 0, 0))
                    ' The 80 × 30 ellipse is centred on the anchor, so half the shadow lies under
                    ' the avatar's feet.
                    g.FillEllipse(shadowBrush, shadowPosition.X - shadowWidth / 2, shadowPosition.Y - shadowHeight / 2, shadowWidth, shadowHeight)
                End Using
            End If
        Next
    End Sub

    Public Function SmoothStep(a As Single, b As Single, t As Single) As Single
        ' Cubic interpolation between two values with smooth acceleration and deceleration
        Dim clamped As Single = Math.Min(Math.Max(t, 0.0F), 1.0F)
        Dim smooth As Single = clamped * clamped * (3.0F - 2.0F * clamped)
        Return a + (b - a) * smooth
    End Function

    Public Sub AnimateRainbowColors(curFrame As Integer)
        ' Frame 90 gives a hue of 0.25. Each player's hash code then shifts its hue so avatars
        ' differ.
        Dim hue As Single = (curFrame Mod 360) / 360.0F ' Cycle through 360 degrees of hue
        For Each playerId In playerAvatars.Keys.ToList()
            Dim hShift As Single = (hue + playerId.GetHashCode() / 1000.0F) Mod 1.0F
            Dim newColor As Color = HsvToRgb(hShift * 360, 0.8, 0.9)
            Dim avatar = playerAvatars(playerId)
            For x As Integer = 0 To avatar.Width - 1
                For y As Integer = 0 To avatar.Height - 1
                    Dim pixel = avatar.GetPixel(x, y)
                    ' Every visible pixel gets the same colour with its own alpha kept. The bitmap
                    ' is changed in place and the original colours are lost.
                    If pixel.A > 0 Then avatar.SetPixel(x, y, Color.FromArgb(pixel.A, newColor))
                Next
            Next
        Next
    End Sub

    Public Function HsvToRgb(H As Double, S As Double, V As Double) As Color
        ' Convert HSV to RGB (H: Hue [0, 360], S: Saturation [0, 1], V: Value [0, 1])
        Dim c As Integer = CInt(Math.Floor(H / 60)) Mod 6
        Dim f As Double = H / 60 - Math.Floor(H / 60)
        ' Here p is the channel maximum, q the minimum, t the falling value and rising the rising
        ' one; each case below places them by sector.
        Dim p As Integer = CInt(V * 255)
        Dim q As Integer = CInt(V * (1 - S) * 255)
        Dim t As Integer = CInt(V * (1 - f * S) * 255)
        Dim rising As Integer = CInt(V * (1 - (1 - f) * S) * 255)

        Select Case c
            Case 0 : Return Color.FromArgb(255, p, rising, q)
            Case 1 : Return Color.FromArgb(255, t, p, q)
            Case 2 : Return Color.FromArgb(255, q, p, rising)
            Case 3 : Return Color.FromArgb(255, q, t, p)
            Case 4 : Return Color.FromArgb(255, rising, q, p)
            Case Else : Return Color.FromArgb(255, p, q, t)
        End Select
    End Function

    Public Sub BounceAvatars(frame As Integer)
        Dim totalFrames As Integer = 120
        Dim cycle As Single = (frame Mod totalFrames) / totalFrames
        For Each playerId In avatarPositions.Keys.ToList()
            Dim centerPos = avatarPositions(playerId)
            ' One 30 px hop per 120-frame cycle.
            avatarPositions(playerId) = centerPos + New Vector3(0, -30.0F * CSng(Math.Abs(Math.Sin(cycle * Math.PI))), 0)
        Next
    End Sub

    Public Function GenerateExplosionVector(radius As Single, frame As Integer) As Vector3
        Dim rand As New Random(frame)

        ' Generate random azimuthal and elevation angles
        Dim azimuthAngle As Single = CSng(rand.NextDouble())
        Dim elevationAngle As Single = CSng(rand.NextDouble())

        Dim inclineRad As Single = 2.0F
        ' The cube root of a uniform value weights the distance toward the outer radius.
        Dim heightOfCone As Single = radius * CSng(Math.Pow(rand.NextDouble(), 1.0 / 3.0))
        ' The elevation value lies in 0 to 1, so the sine input is 0 to 2 radians and the spread
        ' stays between 0 and 1.
        Dim spread As Single = CSng(Math.Sin(elevationAngle * inclineRad))
        Dim x As Single = heightOfCone * spread
        Dim y As Single = heightOfCone * spread
        Dim z As Single = heightOfCone

        Return New Vector3(x * CSng(Math.Cos(azimuthAngle * 2 * Math.PI)), y * CSng(Math.Sin(azimuthAngle * 2 * Math.PI)), z)
    End Function

    Public Sub ExplodeFromPosition(position As Vector3, radius As Single, totalFrames As Integer)
        ' Explode particles in random directions from a center position
        For Each playerId In avatarPositions.Keys.ToList()
            Dim explosionVector As Vector3 = GenerateExplosionVector(radius, totalFrames + playerId.GetHashCode())
            ' Unlike the additive helpers, this replaces every position with the explosion centre
            ' plus a per-player offset that stays the same for a given totalFrames.
            avatarPositions(playerId) = position + explosionVector
        Next
    End Sub

    Public Function LerpColor(a As Color, b As Color, t As Single) As Color
        ' Interpolate between two colors based on the given factor
        Return Color.FromArgb(CInt(a.A + (CInt(b.A) - a.A) * t), CInt(a.R + (CInt(b.R) - a.R) * t), CInt(a.G + (CInt(b.G) - a.G) * t), CInt(a.B + (CInt(b.B) - a.B) * t))
    End Function

    Public Sub DrawProgressBar(g As Graphics, progress As Single)
        ' Draw a progress bar indicating the percentage of the replay that has been played
        Dim barWidth As Integer = ClientSize.Width - 40
        Dim barHeight As Integer = 20
        Dim xStart As Integer = 20
        Dim yStart As Integer = ClientSize.Height - 40

        ' Progress is clamped to 0–1. In an 800-wide client area the bar is 760 wide, and 0.5
        ' fills 380 pixels of it.
        Dim currentProgress As Integer = CInt(barWidth * Math.Min(Math.Max(progress, 0.0F), 1.0F))

        ' Draw the background of the progress bar
        Using backgroundBrush = New SolidBrush(Color.FromArgb(100, 50, 50, 50))
            g.FillRectangle(backgroundBrush, xStart, yStart, barWidth, barHeight)
        End Using

        ' Draw the vibrant progress part of the bar
        Using progressBrush = New SolidBrush(Color.LimeGreen)
            g.FillRectangle(progressBrush, xStart, yStart, currentProgress, barHeight)
        End Using

        ' Draw the outline of the progress bar
        Using outlinePen = New Pen(Color.Black, 2)
            ' The outline is drawn last so it stays visible over both fills.
            g.DrawRectangle(outlinePen, xStart, yStart, barWidth, barHeight)
        End Using
    End Sub

End Class
End Namespace

Public Partial Class Form1
    Inherits Form

    Private Class Ball
        Public UX, UY, UZ As Single    ' unit direction of this slot
        Public X, Y, Z As Single       ' position relative to the screen centre
        Public VX, VY, VZ As Single    ' velocity, used while bouncing
        Public DX, DY, DZ As Single    ' offset from its slot, during the return
        Public DVX, DVY, DVZ As Single ' velocity offset, during the return
        Public Colour As Color
        Public Sprite As Bitmap
    End Class

    Private Enum Stage
        Orbiting
        Bouncing
        Returning
    End Enum

    Private Const CentreDepth As Single = 1500
    Private Const DepthRange As Single = 700
    Private Const ScreenMargin As Single = 0.95F

    ' The time, in seconds, for the formation to reassemble after a bounce.
    Private Const ReturnSeconds As Single = 2.5F
    ' How quickly the formation draws back to its slots.
    Private Const ReturnStiffness As Single = 4.0F

    ' The physics is stepped no coarser than this, so a slow frame does not let
    ' the atoms pass through one another or the walls.
    Private Const MaxStep As Single = 0.004166667F

    ' Atoms fade towards black with depth: down to a minimum brightness at the
    ' back, reached by the far wall.
    Private Const FarBrightness As Single = 0.35F

    Private Shared ReadOnly LightDir As Single() = Normalise(-0.4F, -0.6F, -0.7F)
    ''' <summary>
    ''' The Blinn half-vector between the light direction and the direction to the viewer, (0, 0,
    ''' −1).
    ''' </summary>
    Private Shared ReadOnly HalfDir As Single() = Normalise(LightDir(0), LightDir(1), LightDir(2) - 1.0F)
    Private Shared ReadOnly GoldenAngle As Single = CSng(Math.PI * (3.0 - Math.Sqrt(5.0)))

    ' Baked into each sprite: the ambient fill and the strength of the shine.
    Private Const Ambient As Single = 0.25F
    Private Const Shine As Single = 0.7F

    ' The sprites are drawn to this many pixels a side and then scaled to fit,
    ' so their size follows the atom size rather than being baked at a fixed one.
    Private Const SpriteSize As Integer = 128

    Private ReadOnly settings As MoleculeSettings = MoleculeSettings.Load()
    Private WithEvents FrameTimer As New Timer() With {.Interval = 16}
    Private ReadOnly clock As New Stopwatch()
    Private ReadOnly rng As New Random()
    Private ReadOnly balls As New List(Of Ball)

    Private lastTicks As Long
    Private orbitAngle As Single
    Private phase As Stage = Stage.Orbiting
    Private phaseTime As Single

    Private ReadOnly mode As SaverMode
    Private ReadOnly previewParent As IntPtr

    Public Sub New()
        Me.New(SaverMode.Demo)
    End Sub

    Public Sub New(ByVal mode As SaverMode, Optional ByVal previewParent As IntPtr = Nothing)
        InitializeComponent()
        Me.mode = mode
        Me.previewParent = previewParent

        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        BackColor = settings.BackgroundColour
        KeyPreview = True
        DoubleBuffered = True
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)

        Select Case mode
            Case SaverMode.Screensaver
                StartPosition = FormStartPosition.Manual
                Bounds = Screen.PrimaryScreen.Bounds
                TopMost = True
                ShowInTaskbar = False
            Case SaverMode.Preview
                ShowInTaskbar = False
            Case SaverMode.Demo
                WindowState = FormWindowState.Maximized
        End Select
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        If mode = SaverMode.Preview Then
            ' In preview mode we display within the panel handed to us by
            ' the settings dialogue: the window becomes a child, not a popup.
            Dim style As Integer = NativeMethods.GetWindowLong(Handle, NativeMethods.GWL_STYLE)
            NativeMethods.SetWindowLong(Handle, NativeMethods.GWL_STYLE,
                                        (style Or NativeMethods.WS_CHILD) And Not NativeMethods.WS_POPUP)
            NativeMethods.SetParent(Handle, previewParent)

            Dim rc As New NativeMethods.RECT()
            NativeMethods.GetClientRect(previewParent, rc)
            ' GetClientRect gives Left and Top of 0, so the form takes the panel's whole client
            ' area from its origin.
            Bounds = New Rectangle(0, 0, rc.Right - rc.Left, rc.Bottom - rc.Top)
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        If mode = SaverMode.Screensaver Then
            Cursor.Hide()
        End If
        EnsureBallCount()
        PlaceInFormation()
        clock.Start()
        ' lastTicks is read after the clock starts, so the first frame measures only the time
        ' since showing.
        lastTicks = clock.ElapsedTicks
        FrameTimer.Start()
    End Sub

    ' The perspective focal length, sized so the formation fills most of the
    ' screen height whatever the window's shape.
    Private ReadOnly Property Focal As Single
        Get
            ' For example, a height of 1080 gives 972, so the centre depth of 1500 is drawn at a
            ' scale of 0.648.
            Return ClientSize.Height * 0.9F
        End Get
    End Property

    ' The radius of the formation: the larger of the configured size and the
    ' radius needed to keep the atoms clear of one another.
    Private ReadOnly Property FormationRadius As Single
        Get
            ' For example, AtomSize 40 with 100 atoms gives 40 × 0.7 × 10 = 280. The factor is the
            ' Shine constant, so changing Shine changes this radius too.
            Return Math.Max(settings.FormationSize, settings.AtomSize * Shine * CSng(Math.Sqrt(balls.Count)))
        End Get
    End Property

    ' Keeps the explicit list of balls in step with the settings: colours
    ' changed in the settings result in all the balls now in existence being
    ' deleted and remade; reducing the atom count deletes however many balls 
    ' needed to make the number the same; increasing the atom count adds in as 
    ' many balls as needed to make the number the same. Freshly created atoms 
    ' are placed on their slots. In a mono-coloured display, all atoms are 
    ' single colour chosen by the user in the settings. In a multi-coloured display,
    ' each atom is given a random hue of its own.
    Private Sub EnsureBallCount()
        If gbBallColourChanged = True Then
            For Each b As Ball In balls
                b.Sprite.Dispose()
            Next
            balls.RemoveRange(0, balls.Count)
            gbBallColourChanged = False
        End If

        Dim old As Integer = balls.Count

        While balls.Count < settings.AtomCount
            Dim ball As New Ball() With {.Colour = If(settings.AtomsMultipleColours >= 1,
                                                      HueToColour(RandomRange(0.0F, 360.0F)),
                                                      settings.AtomsSingleColour)}
            ball.Sprite = MakeSprite(ball.Colour)
            balls.Add(ball)
        End While
        While balls.Count > settings.AtomCount
            balls(balls.Count - 1).Sprite.Dispose()
            balls.RemoveAt(balls.Count - 1)
        End While

        ' Every atom is given a slot of its own by the golden angle, so the
        ' directions stay spread evenly however many atoms there are.
        Dim count As Integer = balls.Count
        For i As Integer = 0 To count - 1
            ' lat runs in equal steps from 1 − 1/count down to −1 + 1/count, e.g. 0.75, 0.25,
            ' −0.25, −0.75 for four atoms. ring is the radius of that latitude circle. The golden
            ' angle is about 2.4 rad (137.5°). With no atoms the loop does not run, so the
            ' division by count never sees zero.
            Dim lat As Single = 1.0F - 2.0F * (i + 0.5F) / count
            Dim ring As Single = CSng(Math.Sqrt(1.0F - lat * lat))
            Dim lng As Single = i * GoldenAngle
            balls(i).UX = ring * CSng(Math.Cos(lng))
            balls(i).UY = lat
            balls(i).UZ = ring * CSng(Math.Sin(lng))
        Next

        ' Only the balls just added are put on their slots; the others keep their positions and
        ' velocities. After a colour change old is 0, so every ball is placed.
        For i As Integer = old To count - 1
            Dim s As ValueTuple(Of Single, Single, Single, Single, Single, Single) = Slot(balls(i))
            balls(i).X = s.Item1
            balls(i).Y = s.Item2
            balls(i).Z = s.Item3
            balls(i).VX = s.Item4
            balls(i).VY = s.Item5
            balls(i).VZ = s.Item6
        Next
    End Sub

    ' A colour of the given hue, at full saturation and brightness.
    Private Shared Function HueToColour(ByVal hue As Single) As Color
        ' For example, hue 90 gives h = 1.5 and x = 128 (127.5 rounded to even), so Case 1 returns
        ' (128, 255, 0). Mod keeps the sign, so a negative hue would fall to Case Else.
        Dim h As Single = (hue Mod 360.0F) / 60.0F
        Dim x As Integer = CInt((1.0F - Math.Abs(h Mod 2.0F - 1.0F)) * 255)

        Select Case CInt(Math.Floor(h))
            Case 0 : Return Color.FromArgb(255, x, 0)
            Case 1 : Return Color.FromArgb(x, 255, 0)
            Case 2 : Return Color.FromArgb(0, 255, x)
            Case 3 : Return Color.FromArgb(0, x, 255)
            Case 4 : Return Color.FromArgb(x, 0, 255)
            Case Else : Return Color.FromArgb(255, 0, x)
        End Select
    End Function

    Private Function RandomRange(ByVal min As Single, ByVal max As Single) As Single
        Return min + CSng(rng.NextDouble()) * (max - min)
    End Function

    ' The slot position and velocity of a ball at the current point in the
    ' orbit: the slot direction rotated about the vertical axis and then
    ' tilted about the horizontal one, the velocity being tilted with it.
    Private Function Slot(ByVal b As Ball) As (Single, Single, Single, Single, Single, Single)
        Dim r As Single = FormationRadius
        Dim c As Single = CSng(Math.Cos(orbitAngle))
        Dim s As Single = CSng(Math.Sin(orbitAngle))

        Dim x As Single = (b.UX * c + b.UZ * s) * r
        Dim y As Single = b.UY * r
        Dim z As Single = (-b.UX * s + b.UZ * c) * r

        Dim w As Single = settings.OrbitSpeed
        ' The velocity is the derivative of the rotation: x changes by z and z by −x per radian,
        ' times OrbitSpeed. Matching it means bouncing starts, and returning ends, with no jump in
        ' velocity.
        Dim vx As Single = z * w
        Dim vy As Single = 0.0F
        Dim vz As Single = -x * w

        Dim t As Single = CSng(settings.OrbitTiltDeg * Math.PI / 180.0)
        Dim ct As Single = CSng(Math.Cos(t))
        Dim st As Single = CSng(Math.Sin(t))

        ' The tilt rotates about the x axis by OrbitTiltDeg. Only the position is pushed back by
        ' CentreDepth, because a constant offset adds no velocity.
        Return (x, y * ct - z * st, CentreDepth + y * st + z * ct,
                vx, vy * ct - vz * st, vy * st + vz * ct)
    End Function

    Private Sub FrameTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles FrameTimer.Tick
        ' The elapsed time since the last tick of the timer is used instead of
        ' the timer interval to keep the animation independent of the frame rate.
        Dim ticks As Long = clock.ElapsedTicks
        Dim elapsed As Single = CSng((ticks - lastTicks) / Stopwatch.Frequency)
        lastTicks = ticks
        ' A stalled frame is capped to prevent a large time step and atoms 
        ' passing through walls.
        If elapsed > 0.1F Then
            elapsed = 0.1F
        End If

        ' The angle advances in every stage, so the slots keep turning while the atoms bounce, and
        ' the return chases moving slots. Wrapping at 2π stops the Single from losing precision as
        ' it grows.
        orbitAngle = CSng((orbitAngle + settings.OrbitSpeed * elapsed) Mod (2.0 * Math.PI))

        ' The state machine works out the stage the animation is in.
        phaseTime += elapsed
        ' A stage change takes effect before this frame's motion. StartBouncing and StartReturning
        ' read the balls as the previous frame left them.
        Select Case phase
            Case Stage.Orbiting
                If phaseTime >= settings.OrbitSeconds Then
                    StartBouncing()
                End If
            Case Stage.Bouncing
                If phaseTime >= settings.BounceSeconds Then
                    StartReturning()
                End If
            Case Stage.Returning
                If phaseTime >= ReturnSeconds Then
                    ' The offset left over here is negligible, and PlaceInFormation drops it from
                    ' the next frame on.
                    phase = Stage.Orbiting
                    phaseTime = 0.0F
                End If
        End Select

        ' Each stage behaves differently so this is dealt with accordingly
        If phase = Stage.Orbiting Then
            PlaceInFormation()
        Else
            ' "Sub-steps" are used to ensure that atoms do not move too
            ' much each frame - a slow computer might, otherwise, allow atoms
            ' to move too far because a frame takes too long to perform
            Dim steps As Integer = Math.Max(1, CInt(Math.Ceiling(elapsed / MaxStep)))
            Dim dt As Single = elapsed / steps
            For i As Integer = 1 To steps
                If phase = Stage.Bouncing Then
                    BounceStep(dt)
                Else
                    ReturnStep(dt)
                End If
            Next
            If phase = Stage.Returning Then
                ' Positions are rebuilt once after all sub-steps: the slot at the current orbit
                ' angle plus the offset.
                PlaceReturning()
            End If
        End If

        If mode = SaverMode.Preview AndAlso Not NativeMethods.IsWindow(previewParent) Then
            ' The settings dialogue went away; there is nowhere left to draw.
            Close()
        Else
            Invalidate()
        End If
    End Sub

    ' Applies the orbit to every ball, so every atom is exactly on its slot.
    Private Sub PlaceInFormation()
        For Each ball As Ball In balls
            Dim s As ValueTuple(Of Single, Single, Single, Single, Single, Single) = Slot(ball)
            ball.X = s.Item1
            ball.Y = s.Item2
            ball.Z = s.Item3
            ball.VX = s.Item4
            ball.VY = s.Item5
            ball.VZ = s.Item6
        Next
    End Sub

    ' Releases the formation: each ball keeps its orbital velocity and is given
    ' a random kick in addition.
    Private Sub StartBouncing()
        phase = Stage.Bouncing
        phaseTime = 0.0F

        For Each ball As Ball In balls
            ' uz uniform in −1..1 with a uniform azimuth gives a direction spread evenly over the
            ' sphere. The kick is 60–100% of BounceSpeed.
            Dim uz As Single = RandomRange(-1.0F, 1.0F)
            Dim az As Single = RandomRange(0.0F, 6.2831855F)
            Dim r As Single = CSng(Math.Sqrt(1.0F - uz * uz))
            Dim kick As Single = settings.BounceSpeed * RandomRange(0.6F, 1.0F)
            ball.VX += r * CSng(Math.Cos(az)) * kick
            ball.VY += r * CSng(Math.Sin(az)) * kick
            ball.VZ += uz * kick
        Next
    End Sub

    ' Starts the formation drawing back to the slots from wherever the bouncing
    ' has left the balls.
    Private Sub StartReturning()
        phase = Stage.Returning
        phaseTime = 0.0F

        For Each ball As Ball In balls
            Dim s As ValueTuple(Of Single, Single, Single, Single, Single, Single) = Slot(ball)
            ball.DX = ball.X - s.Item1
            ball.DY = ball.Y - s.Item2
            ball.DZ = ball.Z - s.Item3
            ball.DVX = ball.VX - s.Item4
            ball.DVY = ball.VY - s.Item5
            ball.DVZ = ball.VZ - s.Item6
        Next
    End Sub

    ' Draws the balls back towards their slots: a damped spring, so they glide
    ' home and settle without overshooting.
    Private Sub ReturnStep(ByVal h As Single)
        ' With a spring constant of 16 and damping of 8, the damping squared equals four times the
        ' spring constant (64 = 64), so the spring is critically damped and the offset does not
        ' overshoot. The offset decays as e^(-4t)(1 + 4t), which is about 0.0005 of its start
        ' after ReturnSeconds (2.5 s).
        Dim springConstant As Single = ReturnStiffness * 4.0F
        Dim damping As Single = ReturnStiffness * 2.0F
        For Each ball As Ball In balls
            ' The velocity is updated first and the new value then moves the position
            ' (semi-implicit Euler).
            ball.DVX += (-springConstant * ball.DX - damping * ball.DVX) * h
            ball.DVY += (-springConstant * ball.DY - damping * ball.DVY) * h
            ball.DVZ += (-springConstant * ball.DZ - damping * ball.DVZ) * h
            ball.DX += ball.DVX * h
            ball.DY += ball.DVY * h
            ball.DZ += ball.DVZ * h
        Next
    End Sub

    ' Places the balls at their slots with the remaining offset, so the return
    ' joins the orbit smoothly with no jump in position or velocity.
    Private Sub PlaceReturning()
        For Each ball As Ball In balls
            Dim s As ValueTuple(Of Single, Single, Single, Single, Single, Single) = Slot(ball)
            ball.X = s.Item1 + ball.DX
            ball.Y = s.Item2 + ball.DY
            ball.Z = s.Item3 + ball.DZ
            ball.VX = s.Item4 + ball.DVX
            ball.VY = s.Item5 + ball.DVY
            ball.VZ = s.Item6 + ball.DVZ
        Next
    End Sub

    ' Advances the balls' positions and velocities by a single time step, with
    ' gravity, collision between the balls and reflection off the walls.
    Private Sub BounceStep(ByVal h As Single)
        Dim r As Single = settings.AtomSize
        Dim gravity As Single
        gravity = settings.Gravity * h

        For Each ball As Ball In balls
            ' Screen y grows downwards (OnPaint adds Y to the centre), so a positive Gravity pulls
            ' the atoms down.
            ball.VY += gravity
            ball.X += ball.VX * h
            ball.Y += ball.VY * h
            ball.Z += ball.VZ * h
        Next

        ' Collision detection is O(n^2).
        Dim minDist As Single = r * 2.0F
        For i As Integer = 0 To balls.Count - 2
            Dim a As Ball = balls(i)
            For j As Integer = i + 1 To balls.Count - 1
                Dim b As Ball = balls(j)
                Dim dx As Single = b.X - a.X
                Dim dy As Single = b.Y - a.Y
                Dim dz As Single = b.Z - a.Z
                Dim d2 As Single = dx * dx + dy * dy + dz * dz
                ' Coincident centres have no line between them, and d would be zero in the
                ' divisions below, so such a pair is skipped.
                If d2 >= minDist * minDist OrElse d2 = 0.0F Then
                    Continue For
                End If

                Dim d As Single = CSng(Math.Sqrt(d2))
                Dim nx As Single = dx / d
                Dim ny As Single = dy / d
                Dim nz As Single = dz / d

                ' Push the balls apart so they no longer overlap.
                Dim overlap As Single = (minDist - d) / 2.0F
                ' Each ball moves half the overlap, leaving them exactly 2 × AtomSize apart. Pairs
                ' are resolved one at a time, so a push can overlap a ball already checked; a
                ' later sub-step picks that up.
                a.X -= nx * overlap
                a.Y -= ny * overlap
                a.Z -= nz * overlap
                b.X += nx * overlap
                b.Y += ny * overlap
                b.Z += nz * overlap

                ' Swap the balls' velocities along the line of centres: the
                ' elastic exchange of momentum and energy.
                Dim imp As Single = (a.VX - b.VX) * nx + (a.VY - b.VY) * ny + (a.VZ - b.VZ) * nz
                ' imp is how fast a closes on b along the normal. If the pair is already
                ' separating, the velocities are left alone, so an overlapping pair is not sent
                ' back together.
                If imp <= 0.0F Then
                    Continue For
                End If
                ' Subtracting imp from a and adding it to b exchanges their normal components. For
                ' equal masses this conserves momentum and kinetic energy.
                a.VX -= imp * nx
                a.VY -= imp * ny
                a.VZ -= imp * nz
                b.VX += imp * nx
                b.VY += imp * ny
                b.VZ += imp * nz
            Next
        Next

        ' w and ht are the half-width and half-height of the view per unit of depth, shrunk by
        ' ScreenMargin. For example, 1920×1080 gives Focal 972, w ≈ 0.938 and ht ≈ 0.528. The side
        ' walls are the planes x = ±w·z and y = ±ht·z, so they widen with depth like the view.
        Dim w As Single = ClientSize.Width / 2.0F / Focal * ScreenMargin
        Dim ht As Single = ClientSize.Height / 2.0F / Focal * ScreenMargin
        ' These are the lengths of the normals (1, 0, −w) and (0, 1, −ht). Dividing by them makes
        ' each wall normal unit length, so Wall's depth is in world units.
        Dim xWallNormalLength As Single = CSng(Math.Sqrt(1.0F + w * w))
        Dim yWallNormalLength As Single = CSng(Math.Sqrt(1.0F + ht * ht))

        For Each ball As Ball In balls
            ' Reflecting walls about the viewer: the edges of the view (right,
            ' left, bottom, top), then the near and far planes.
            Wall(ball, r, 1.0F / xWallNormalLength, 0.0F, -w / xWallNormalLength, 0.0F)
            Wall(ball, r, -1.0F / xWallNormalLength, 0.0F, -w / xWallNormalLength, 0.0F)
            Wall(ball, r, 0.0F, 1.0F / yWallNormalLength, -ht / yWallNormalLength, 0.0F)
            Wall(ball, r, 0.0F, -1.0F / yWallNormalLength, -ht / yWallNormalLength, 0.0F)
            ' The near and far planes, z = 800 and z = 2200, are CentreDepth ∓ DepthRange. OnPaint
            ' fades over the same range, so change them together.
            Wall(ball, r, 0.0F, 0.0F, -1.0F, 800.0F)
            Wall(ball, r, 0.0F, 0.0F, 1.0F, -2200.0F)
        Next
    End Sub

    ' Deflects the ball from a wall if it has reached it, reversing the
    ' component of its velocity that is pointing into the wall (along the
    ' wall's normal) and pushing it clear of it.
    ' The wall is given by the equation nx x + ny y + nz z + d = 0 with the
    ' normal vector (nx, ny, nz) pointing out of the volume.
    Private Shared Sub Wall(ByVal b As Ball, ByVal radius As Single, ByVal nx As Single, ByVal ny As Single, ByVal nz As Single, ByVal d As Single)
        ' The radius is added so that the sphere's surface, not its centre, meets the wall. A
        ' positive depth is how far the ball has passed it.
        Dim depth As Single = nx * b.X + ny * b.Y + nz * b.Z + d + radius
        If depth > 0.0F Then
            b.X -= nx * depth
            b.Y -= ny * depth
            b.Z -= nz * depth

            Dim imp As Single = nx * b.VX + ny * b.VY + nz * b.VZ
            ' Only a velocity heading outwards is reflected. A ball already moving back in is just
            ' moved clear, so it is not turned back into the wall.
            If imp > 0.0F Then
                b.VX -= 2.0F * imp * nx
                b.VY -= 2.0F * imp * ny
                b.VZ -= 2.0F * imp * nz
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half

        Dim cx As Single = ClientSize.Width / 2.0F
        Dim cy As Single = ClientSize.Height / 2.0F
        Dim f As Single = Focal
        ' The sprite's rim lies one pixel inside its edge (64 / 63 of a half
        ' side), so the sprite is drawn slightly larger than the atom.
        Dim spriteRadius As Single = 1.0158731F
        Dim near As Single = 800.0F
        Dim far As Single = near + 2 * DepthRange

        ' Drawn back to front so the nearer atoms cover the farther ones.
        For Each b As Ball In balls.OrderByDescending(Function(x) x.Z)
            Dim scale As Single = f / b.Z
            Dim scrX As Single = cx + b.X * scale
            Dim scrY As Single = cy + b.Y * scale
            Dim radius As Single = settings.AtomSize * scale

            ' Half the side of the sprite as drawn.
            Dim spriteSize As Single = radius * spriteRadius

            g.DrawImage(b.Sprite, scrX - spriteSize, scrY - spriteSize, spriteSize * 2.0F, spriteSize * 2.0F)

            ' fade is 1 at the near plane, 0.675 at depth 1500 and 0.35 at the far plane. It is
            ' clamped because Color.FromArgb rejects an alpha outside 0–255.
            Dim fade As Single = 1.0F - (1.0F - FarBrightness) * (b.Z - near) / (far - near)
            fade = Math.Max(0.0F, Math.Min(1.0F, fade))
            If fade < 1.0F Then
                ' Darkens the atom with a translucent black disc laid over it.
                Using brush As New SolidBrush(Color.FromArgb(CInt((1.0F - fade) * 255), Color.Black))
                    g.FillEllipse(brush, scrX - radius, scrY - radius, radius * 2.0F, radius * 2.0F)
                End Using
            End If
        Next
    End Sub

    Private Shared Function MakeSprite(ByVal col As Color) As Bitmap
        Const size As Integer = SpriteSize
        Dim c As Single = size / 2.0F
        Dim rim As Single = c - 1.0F

        ' The sprite is shaded per pixel: a diffuse lambertian term plus a
        ' specular highlight, with the lighting embedded in the sprite image.

        Dim pix(size * size - 1) As Integer

        For y As Integer = 0 To size - 1
            For x As Integer = 0 To size - 1
                Dim dx As Single = (x + 0.5F - c) / rim
                Dim dy As Single = (y + 0.5F - c) / rim
                Dim r As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                ' Antialiases the edge of the atom
                Dim alpha As Single = Math.Max(0.0F, Math.Min(1.0F, (1.0F - r) * rim + 0.5F))
                If alpha <= 0.0F Then
                    Continue For
                End If

                ' Out of bounds values are clamped to the boundary of the circle
                If r > 1.0F Then
                    dx /= r
                    dy /= r
                End If

                ' Pythagoreanism; as the sphere makes this sprite, the
                ' third dimension ensues from squaring off the other two
                Dim dz As Single = -CSng(Math.Sqrt(Math.Max(0.0F, 1.0F - dx * dx - dy * dy)))
                Dim diffuse As Single = Math.Max(0.0F, dx * LightDir(0) + dy * LightDir(1) + dz * LightDir(2))
                ' The ambient fill plus the diffuse light
                Dim fill As Single = Ambient + 0.75F * diffuse

                ' Specular component: the half-vector term to the 32nd power
                Dim h As Single = Math.Max(0.0F, dx * HalfDir(0) + dy * HalfDir(1) + dz * HalfDir(2))
                Dim p As Single = h * h
                p = p * p
                p = p * p
                p = p * p
                ' The same amount is added to every channel, which makes the highlight white.
                Dim specular As Single = p * p * Shine * 255.0F

                ' Channels are multiplied by alpha because the Format32bppPArgb bitmap expects
                ' premultiplied colour.
                Dim rr As Integer = CInt(Math.Min(255.0F, col.R * fill + specular) * alpha)
                Dim gg As Integer = CInt(Math.Min(255.0F, col.G * fill + specular) * alpha)
                Dim bb As Integer = CInt(Math.Min(255.0F, col.B * fill + specular) * alpha)
                ' Packs the premultiplied pixel as 32 bit ARGB
                pix(y * size + x) = CInt(alpha * 255.0F) << 24 Or rr << 16 Or gg << 8 Or bb
            Next
        Next

        ' Copies the pixels into a premultiplied-alpha bitmap.
        Dim sprite As New Bitmap(size, size, Imaging.PixelFormat.Format32bppPArgb)
        Dim data As Imaging.BitmapData = sprite.LockBits(New Rectangle(0, 0, size, size), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppPArgb)
        ' A single copy works because each 128-pixel row of 4-byte pixels is exactly 512 bytes,
        ' with no padding.
        Runtime.InteropServices.Marshal.Copy(pix, 0, data.Scan0, pix.Length)
        sprite.UnlockBits(data)
        Return sprite
    End Function

    Private Shared Function Normalise(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Single()
        Dim l As Single = CSng(Math.Sqrt(x * x + y * y + z * z))
        Return New Single() {x / l, y / l, z / l}
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)

        ' In preview, keys neither close the panel nor open the settings.
        If mode = SaverMode.Preview Then
            Return
        End If

        Select Case e.KeyCode
            Case Keys.F1
                ShowSettings()
                e.Handled = True
            Case Keys.Escape
                Close()
            Case Else
                ' Escape closes any window, but other keys close only the full-screen saver, so a
                ' demo window stays open.
                If mode = SaverMode.Screensaver Then
                    Close()
                End If
        End Select
    End Sub

    Private Sub ShowSettings()
        ' Raised before the dialog opens; OnMouseDown leaves the saver open while it is set.
        SaverInput.Suspended = True
        If mode = SaverMode.Screensaver Then
            Cursor.Show()
        End If
        Try
            Using dlg As New SettingsForm(settings, AddressOf EnsureBallCount, Me)
                dlg.ShowDialog(Me)
            End Using
        Finally
            If mode = SaverMode.Screensaver Then
                Cursor.Hide()
            End If
            ' These sit in Finally, so the mouse state and Suspended are restored even if the
            ' dialog throws.
            SaverInput.ResetMouse()
            SaverInput.Suspended = False
        End Try
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If mode = SaverMode.Screensaver AndAlso SaverInput.MovedFarEnough(PointToScreen(e.Location)) Then
            Close()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If mode = SaverMode.Screensaver AndAlso Not SaverInput.Suspended Then
            Close()
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        ' The timer stops before the sprites are disposed, so no later tick invalidates the form
        ' to paint with them.
        FrameTimer.Stop()
        For Each b As Ball In balls
            b.Sprite.Dispose()
        Next
        MyBase.OnFormClosed(e)
    End Sub

End Class

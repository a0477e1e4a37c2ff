''' <summary>
''' Runs a top-down shooter in one Windows Forms window: the player's ship moves and fires upward
''' while enemies fall from above. A 16 ms timer drives GameLoop, which moves the player, spawns
''' enemies on a level-dependent interval, advances bullets, enemies and explosions, resolves
''' collisions, then invalidates so OnPaint redraws the frame. Key events record held keys and turn
''' them into a direction that the Player applies on its next Update, while Space and P act at once.
''' The isRunning and isPaused flags are shared by the loop, input and painting, and they choose
''' between the title, playing, paused and game-over screens. StartGame resets every list, the score
''' and the level before it starts the timer.
''' </summary>
Public Class Form1

    '-------------------- Game Form --------------------
    Inherits Form

    ''' <summary>
    ''' Not started until StartGame and stopped by EndGame, so on the title and game-over screens no
    ''' tick updates or repaints anything.
    ''' </summary>
    Private gameTimer As Timer
    Private rand As New Random()

    ' Game state
    Private playerShip As Player
    ''' <summary>
    ''' GameLoop walks all three lists from the end, so a RemoveAt inside the loop never shifts an
    ''' element that is still to be visited.
    ''' </summary>
    Private bullets As New List(Of Bullet)()
    Private enemies As New List(Of Enemy)()
    Private explosions As New List(Of Explosion)()

    Private score As Integer = 0
    Private level As Integer = 1
    ''' <summary>
    ''' Counts ticks since the last spawn and is reset to 0 whenever SpawnEnemy runs.
    ''' </summary>
    Private spawnCounter As Integer = 0
    ''' <summary>
    ''' False on the title and game-over screens, where every key but Enter is ignored.
    ''' </summary>
    Private isRunning As Boolean = False
    Private isPaused As Boolean = False

    ' UI Labels
    Private lblScore As Label
    Private lblLives As Label
    Private lblLevel As Label

    ' input handling
    Private keysPressed As New HashSet(Of Keys)()

    Public Sub New()
        Text = "Aerial Warfare - VB.NET"
        ClientSize = New Size(800, 600)
        ' Double buffering keeps the full-frame repaint on every tick from flickering.
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        CenterToScreen()
        InitializeUI()
        InitializeGame()
        ' 16 ms gives about 60 ticks per second. Speeds and counters elsewhere are counted per
        ' tick, so changing this interval changes the pace of the game.
        gameTimer = New Timer With {.Interval = 16}
        AddHandler gameTimer.Tick, AddressOf GameLoop
        AddHandler Me.KeyDown, AddressOf Form1_KeyDown
        AddHandler Me.KeyUp, AddressOf Form1_KeyUp

    End Sub

    Private Sub InitializeUI()
        lblScore = New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Location = New Point(10, 10)}
        Controls.Add(lblScore)

        lblLives = New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Location = New Point(10, 30)}
        Controls.Add(lblLives)

        lblLevel = New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Location = New Point(10, 50)}
        Controls.Add(lblLevel)
    End Sub

    Private Sub InitializeGame()
        ' The ship starts centred 80 px above the bottom, at (400, 520) in the 800x600 client
        ' area. A new Player also restores its 5 lives.
        playerShip = New Player(New PointF(CSng(ClientSize.Width / 2), CSng(ClientSize.Height - 80)))
        bullets.Clear()
        enemies.Clear()
        explosions.Clear()
        score = 0
        level = 1
        spawnCounter = 0
        ' Leaves the game stopped; StartGame sets isRunning after this reset.
        isRunning = False
        isPaused = False
        UpdateUILabels()
    End Sub

    Private Sub StartGame()
        InitializeGame()
        isRunning = True
        gameTimer.Start()
        ' Returns focus to the form, whose KeyDown and KeyUp handlers carry all input.
        Me.Focus()
    End Sub

    Private Sub RestartGame()
        StartGame()
    End Sub

    Private Sub TogglePause()
        ' Pausing is ignored on the title and game-over screens.
        If Not isRunning Then Return
        isPaused = Not isPaused
    End Sub

    Private Sub EndGame()
        isRunning = False
        gameTimer.Stop()
        ' One last repaint shows the game-over overlay, because the stopped timer no longer calls
        ' Invalidate.
        Invalidate()
    End Sub

    '-------------------- Game Loop --------------------
    Private Sub GameLoop(sender As Object, e As EventArgs)
        ' While paused, the timer keeps ticking but only repaints, so the PAUSED overlay stays on
        ' screen and every position is frozen.
        If Not isRunning OrElse isPaused Then
            Invalidate()
            Return
        End If

        ' Update player movement
        playerShip.Update(ClientSize)


        spawnCounter += 1
        ' Ticks between spawns drop by 3 per level, with a floor of 12. Level 1 waits 40 ticks,
        ' level 5 waits 28 and level 10 waits 13; level 11 would compute 10 and is held at 12.
        Dim spawnInterval = Math.Max(40 - (level - 1) * 3, 12) ' faster at higher levels
        If spawnCounter >= spawnInterval Then
            spawnCounter = 0
            SpawnEnemy()
        End If

        ' Update bullets
        For i = bullets.Count - 1 To 0 Step -1
            bullets(i).Update()
            ' Bullets only move upward, so only the top edge is checked. The 50 px margin lets a
            ' bullet leave the view completely before it is dropped.
            If bullets(i).Position.Y < -50 Then
                bullets.RemoveAt(i)
            End If
        Next

        ' Update enemies
        For i = enemies.Count - 1 To 0 Step -1
            enemies(i).Update()
            ' Enemies start above the top edge, so the top is not checked. The sides get 100 px of
            ' slack for the sideways drift of Medium enemies.
            If enemies(i).Position.Y > ClientSize.Height + 50 OrElse enemies(i).Position.X < -100 OrElse enemies(i).Position.X > ClientSize.Width + 100 Then
                ' Enemy left the screen, remove it.
                enemies.RemoveAt(i)
            End If
        Next

        ' Update explosions
        For i = explosions.Count - 1 To 0 Step -1
            explosions(i).Update()
            ' An explosion is removed right after the update that brings its life to 18.
            If explosions(i).IsFinished Then
                explosions.RemoveAt(i)
            End If
        Next

        ' Collision: bullets vs enemies
        For i = bullets.Count - 1 To 0 Step -1
            ' Bounds is read once per bullet, because the bullet may be removed inside the inner
            ' loop.
            Dim bRect As RectangleF = bullets(i).Bounds
            For j = enemies.Count - 1 To 0 Step -1
                If bRect.IntersectsWith(enemies(j).Bounds) Then
                    ' Damage enemy
                    enemies(j).Health -= bullets(i).Damage
                    ' Each bullet hits at most one enemy: it is removed here, and Exit For leaves
                    ' the enemy loop before bullets(i) is read again. With damage 8, a Light enemy
                    ' (8 health) dies in one hit, a Medium (18) in three and a Heavy (40) in five.
                    bullets.RemoveAt(i)
                    If enemies(j).Health <= 0 Then
                        score += enemies(j).ScoreValue
                        ' Spawn explosion at enemy location
                        explosions.Add(New Explosion(enemies(j).Position))
                        enemies.RemoveAt(j)
                        ' Level up when the score reaches the threshold
                        If score >= level * 100 Then
                            ' The level rises by at most one per kill. At level 1 with score 90, a
                            ' Light kill brings the score to 100 and the level to 2; the next step
                            ' then needs a score of 200.
                            level += 1
                        End If
                    End If
                    Exit For
                End If
            Next
        Next

        ' Collision: player vs enemies
        For i = enemies.Count - 1 To 0 Step -1
            Dim pRect As RectangleF = playerShip.Bounds
            If pRect.IntersectsWith(enemies(i).Bounds) Then
                ' Contact costs one life and destroys the enemy, so the same enemy cannot hit the
                ' ship again on the next tick.
                playerShip.Lives -= 1
                explosions.Add(New Explosion(playerShip.Position))
                enemies.RemoveAt(i)
                ' EndGame only stops the timer and clears isRunning. The rest of this tick still
                ' runs, so the labels show the final lives value.
                If playerShip.Lives <= 0 Then
                    ' Game over
                    EndGame()
                End If
            End If
        Next

        UpdateUILabels()
        Invalidate()
    End Sub

    '-------------------- Enemy spawns --------------------
    Private Sub SpawnEnemy()
        ' The upper bound of Next is exclusive, so x falls in 30..769 for an 800 px width, which
        ' keeps spawns off the very edges.
        Dim x As Integer = rand.Next(30, ClientSize.Width - 30)
        Dim roll As Double = rand.NextDouble()
        Dim e As Enemy
        ' One roll picks the type: below 0.6 gives Light (60%), 0.6 to 0.9 gives Medium (30%) and
        ' the rest gives Heavy (10%). Larger types start higher so that their bigger bounds begin
        ' fully above the view.
        If roll < 0.6 Then
            e = New Enemy(New PointF(x, -40), EnemyType.Light, level)
        ElseIf roll < 0.9 Then
            e = New Enemy(New PointF(x, -60), EnemyType.Medium, level)
        Else
            e = New Enemy(New PointF(x, -80), EnemyType.Heavy, level)
        End If
        enemies.Add(e)
    End Sub

    '-------------------- UI helpers --------------------
    Private Sub UpdateUILabels()
        lblScore.Text = $"Score: {score}"
        lblLives.Text = $"Lives: {playerShip.Lives}"
        lblLevel.Text = $"Level: {level}"
    End Sub

    '-------------------- Input Handling --------------------
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs)
        If Not isRunning Then
            ' Before the first game and after game over, Enter is the only key that has any
            ' effect.
            If e.KeyCode = Keys.Enter Then
                StartGame()
            End If
            Return
        End If

        ' Held keys feed UpdateMovementFromKeys. The HashSet stops auto-repeated KeyDown events
        ' from adding duplicates.
        keysPressed.Add(e.KeyCode)


        If e.KeyCode = Keys.Space Then
            ' A shot is fired on each KeyDown, so holding Space keeps firing through keyboard
            ' auto-repeat, limited by the fire cooldown. Shoot returns Nothing while the cooldown
            ' is running.
            Dim b As Bullet = playerShip.Shoot()
            If b IsNot Nothing Then
                bullets.Add(b)
            End If
        ElseIf e.KeyCode = Keys.P Then
            TogglePause()
        End If

        UpdateMovementFromKeys()
    End Sub

    Private Sub Form1_KeyUp(sender As Object, e As KeyEventArgs)
        If keysPressed.Contains(e.KeyCode) Then
            keysPressed.Remove(e.KeyCode)
        End If

        UpdateMovementFromKeys()
    End Sub
    Private Sub UpdateMovementFromKeys()
        Dim vx As Single = 0
        Dim vy As Single = 0
        ' Opposite keys cancel out, so Left plus Right gives vx 0. The result is a raw direction
        ' with components in -1..1; Player.Update normalizes it and applies Speed.
        If keysPressed.Contains(Keys.Left) OrElse keysPressed.Contains(Keys.A) Then vx -= 1
        If keysPressed.Contains(Keys.Right) OrElse keysPressed.Contains(Keys.D) Then vx += 1
        If keysPressed.Contains(Keys.Up) OrElse keysPressed.Contains(Keys.W) Then vy -= 1
        If keysPressed.Contains(Keys.Down) OrElse keysPressed.Contains(Keys.S) Then vy += 1

        playerShip.SetInputVelocity(vx, vy)
    End Sub

    '-------------------- Drawing --------------------
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Draw background gradient
        Using bg As New Drawing2D.LinearGradientBrush(ClientRectangle, Color.LightSkyBlue, Color.CornflowerBlue, 90)
            ' Filling the whole client area each frame also erases the previous frame.
            g.FillRectangle(bg, ClientRectangle)
        End Using


        ' The ship is hidden only on the game-over screen, when the game is stopped with no lives
        ' left.
        If isRunning OrElse playerShip.Lives > 0 Then
            playerShip.Draw(g)
        End If


        ' Draw order sets layering: bullets first, then enemies, with explosions on top.
        For Each b As Bullet In bullets
            b.Draw(g)
        Next


        For Each en As Enemy In enemies
            en.Draw(g)
        Next

        For Each ex As Explosion In explosions
            ex.Draw(g)
        Next

        ' Overlay text
        If Not isRunning AndAlso playerShip.Lives <= 0 Then
            ' Stopped with no lives left means game over. Stopped with lives left is the title
            ' screen, because a fresh Player has 5 lives.
            DrawCenteredText(g, "GAME OVER", New Font("Segoe UI", 36, FontStyle.Bold), Brushes.White, New PointF(CSng(ClientSize.Width / 2), CSng(ClientSize.Height / 2 - 40)))
            DrawCenteredText(g, $"Final Score: {score}", New Font("Segoe UI", 18, FontStyle.Bold), Brushes.White, New PointF(CSng(ClientSize.Width / 2), CSng(ClientSize.Height / 2 + 10)))
            DrawCenteredText(g, "Press Start to play again", New Font("Segoe UI", 12), Brushes.White, New PointF(CSng(ClientSize.Width / 2), CSng(ClientSize.Height / 2 + 50)))
        Else
            If isPaused Then
                Using pausedFont As New Font("Segoe UI", 36, FontStyle.Bold)
                    DrawCenteredText(g, "PAUSED", pausedFont, Brushes.White, New PointF(CSng(ClientSize.Width / 2), CSng(ClientSize.Height / 2 - 20)))
                End Using
            ElseIf Not isRunning Then
                DrawCenteredText(g, "Aerial Warfare", New Font("Segoe UI", 28, FontStyle.Bold), Brushes.White, New PointF(CSng(ClientSize.Width / 2), CSng(ClientSize.Height / 2 - 40)))
                DrawCenteredText(g, "Press Start (or Enter) to begin", New Font("Segoe UI", 14), Brushes.White, New PointF(CSng(ClientSize.Width / 2), CSng(ClientSize.Height / 2 + 10)))
                DrawCenteredText(g, "Move: Arrow keys or WASD • Shoot: Space • Pause: P", New Font("Segoe UI", 10), Brushes.White, New PointF(CSng(ClientSize.Width / 2), CSng(ClientSize.Height / 2 + 40)))
            End If
        End If

        ' The base call comes last, so any Paint handlers draw on top of the game.
        MyBase.OnPaint(e)
    End Sub

    Private Sub DrawCenteredText(g As Graphics, caption As String, captionFont As Font, brush As Brush, center As PointF)
        Dim textSize = g.MeasureString(caption, captionFont)
        ' A black copy 2 px down and to the right acts as a drop shadow under the coloured text.
        ' MeasureString centres both copies on the given point.
        g.DrawString(caption, captionFont, Brushes.Black, center.X - textSize.Width / 2 + 2, center.Y - textSize.Height / 2 + 2)
        g.DrawString(caption, captionFont, brush, center.X - textSize.Width / 2, center.Y - textSize.Height / 2)
    End Sub

    Private Enum EnemyType
        Light
        Medium
        Heavy
    End Enum


    ''' <summary>
    ''' Holds the ship's position, lives and fire cooldown. GameLoop calls Update once per tick, and
    ''' the key handlers set the direction through SetInputVelocity.
    ''' </summary>
    Private Class Player
        Public Property Position As PointF
        Public Property Speed As Single = 5.5F
        Public Property Lives As Integer = 5

        Private inputVX As Single = 0
        Private inputVY As Single = 0
        Private fireCooldown As Integer = 0

        Public Sub New(pos As PointF)
            Position = pos
        End Sub

        Public ReadOnly Property Bounds As RectangleF
            Get
                ' A 36x36 box centred on Position, slightly larger than the drawn triangle, which
                ' spans ±16 px across.
                Return New RectangleF(Position.X - 18, Position.Y - 18, 36, 36)
            End Get
        End Property

        Public Sub SetInputVelocity(vx As Single, vy As Single)
            inputVX = vx
            inputVY = vy
        End Sub

        Public Sub Update(clientSize As Size)

            Dim vx As Single = inputVX
            Dim vy As Single = inputVY

            ' normalize
            If (vx <> 0 Or vy <> 0) Then
                ' Normalizing keeps diagonal speed equal to straight speed. Input (1, 1) has
                ' magnitude of about 1.414, which gives about 0.707 per axis, or 3.89 px per axis
                ' at Speed 5.5.
                Dim mag As Single = CSng(Math.Sqrt(vx * vx + vy * vy))
                vx /= mag
                vy /= mag
            End If

            ' Movement is applied first and then clamped, so the centre stays 20 px inside each
            ' edge: X stays in 20..780 for an 800 px width.
            Position = New PointF(Position.X + vx * Speed, Position.Y + vy * Speed)

            ' Clamp
            Position = New PointF(Math.Max(20, Math.Min(clientSize.Width - 20, Position.X)), Math.Max(20, Math.Min(clientSize.Height - 20, Position.Y)))

            ' Update cooldown
            If fireCooldown > 0 Then fireCooldown -= 1
        End Sub

        Public Function Shoot() As Bullet
            If fireCooldown > 0 Then Return Nothing
            ' The cooldown counts down once per Update, so the next Shoot succeeds 10 ticks later.
            fireCooldown = 10 ' ~10 frames cooldown
            ' The bullet spawns 24 px above the centre, just past the nose at -16. It moves 10 px
            ' up per tick and deals 8 damage.
            Return New Bullet(New PointF(Position.X, Position.Y - 24), New PointF(0, -10), 8)
        End Function

        Public Sub Draw(g As Graphics)
            ' Draw triangle
            Dim p1 As New PointF(Position.X, Position.Y - 16)
            Dim p2 As New PointF(Position.X - 16, Position.Y + 12)
            Dim p3 As New PointF(Position.X + 16, Position.Y + 12)
            Dim pts As PointF() = {p1, p2, p3}

            Using brush As New SolidBrush(Color.Yellow)
                g.FillPolygon(brush, pts)
            End Using
            Using pen As New Pen(Color.Black, 1.2F)
                g.DrawPolygon(pen, pts)
                ' Cockpit
                g.DrawEllipse(pen, Position.X - 4, Position.Y - 2, 8, 6)
            End Using
        End Sub
    End Class

    '-------------------- Bullet Class --------------------
    Private Class Bullet
        Public Property Position As PointF
        Public Property Velocity As PointF
        Public Property Damage As Integer

        Public Sub New(pos As PointF, vel As PointF, dmg As Integer)
            Position = pos
            Velocity = vel
            Damage = dmg
        End Sub

        Public Sub Update()
            Position = New PointF(Position.X + Velocity.X, Position.Y + Velocity.Y)
        End Sub

        Public ReadOnly Property Bounds As RectangleF
            Get
                ' The 8x16 hit box is wider than the 4x12 rectangle that is drawn.
                Return New RectangleF(Position.X - 4, Position.Y - 8, 8, 16)
            End Get
        End Property

        Public Sub Draw(g As Graphics)
            g.FillRectangle(Brushes.White, Position.X - 2, Position.Y - 8, 4, 12)
        End Sub
    End Class

    '-------------------- Enemy Class --------------------
    Private Class Enemy
        Public Property Position As PointF
        Public Property Velocity As PointF
        Public Property Health As Integer
        Public Property [Type] As EnemyType
        Public Property ScoreValue As Integer

        Public Sub New(pos As PointF, enemyKind As EnemyType, level As Integer)
            Position = pos
            [Type] = enemyKind
            Dim baseSpeed As Single = 2.0F
            Select Case enemyKind
                Case EnemyType.Light
                    Health = 8
                    ScoreValue = 10
                    ' At level 1 a Light enemy falls 2.65 px per tick, and each level adds 0.05.
                    ' Heavier types start slower and gain less per level.
                    Velocity = New PointF(0, baseSpeed + 0.6F + level * 0.05F)
                ' A Medium enemy gets a fixed sideways drift in -1.25..1.25 px per tick, picked
                ' once here. The sine wobble in Update adds to this drift.
                Case EnemyType.Medium
                    Health = 18
                    ScoreValue = 25
                    ' slight horizontal wobble
                    Velocity = New PointF(CSng(New Random().NextDouble() - 0.5) * 2.5F, baseSpeed + 0.4F + level * 0.04F)
                Case EnemyType.Heavy
                    Health = 40
                    ScoreValue = 60
                    Velocity = New PointF(0, baseSpeed + 0.2F + level * 0.03F)
            End Select
        End Sub
        Public Sub Update()
            Position = New PointF(Position.X + Velocity.X, Position.Y + Velocity.Y)
            ' slight wobble for medium enemies
            If [Type] = EnemyType.Medium Then
                ' The wobble follows the vertical position: sin(Y/12) adds between -1 and 1 px per
                ' tick, so the path snakes as the enemy falls.
                Position = New PointF(Position.X + CSng(Math.Sin(Position.Y / 12)), Position.Y)
            End If
        End Sub

        Public ReadOnly Property Bounds As RectangleF
            Get
                ' Squares of 30, 42 and 64 px for Light, Medium and Heavy, centred on Position.
                ' Draw uses the same box.
                Dim size As Integer = If([Type] = EnemyType.Light, 30, If([Type] = EnemyType.Medium, 42, 64))
                Return New RectangleF(CSng(Position.X - size / 2), CSng(Position.Y - size / 2), size, size)
            End Get
        End Property

        Public Sub Draw(g As Graphics)
            Dim r = Bounds
            Select Case [Type]
                Case EnemyType.Light
                    Using b As New SolidBrush(Color.OrangeRed)
                        g.FillEllipse(b, r)
                    End Using
                Case EnemyType.Medium
                    Using b As New SolidBrush(Color.DarkRed)
                        g.FillEllipse(b, r)
                    End Using
                Case EnemyType.Heavy
                    Using b As New SolidBrush(Color.Maroon)
                        g.FillEllipse(b, r)
                    End Using
            End Select
            Using p As New Pen(Color.Black, 1.0F)
                g.DrawEllipse(p, r)
            End Using
        End Sub
    End Class
    '-------------------- Explosion Class --------------------
    Private Class Explosion
        Public Property Position As PointF
        Private life As Integer = 0
        Private maxLife As Integer = 18

        Public Sub New(pos As PointF)
            Position = pos
            life = 0
        End Sub

        Public Sub Update()
            life += 1
        End Sub

        Public ReadOnly Property IsFinished As Boolean
            Get
                ' Because GameLoop removes an explosion right after the update that reaches 18,
                ' the last frame drawn shows life 17.
                Return life >= maxLife
            End Get
        End Property

        Public Sub Draw(g As Graphics)
            ' t runs from 0 to 1 over the lifetime, and the circle grows from 8 to 56 px wide
            ' while it fades. At life 9, t is 0.5, the diameter is 32 px and alpha is CInt(127.5),
            ' which rounds to 128.
            Dim t As Single = CSng(life) / CSng(maxLife)
            Dim r As Single = 8 + t * 48
            Dim alpha As Integer = CInt(255 * (1 - t))
            ' Color.FromArgb accepts only alpha values in 0..255.
            alpha = Math.Max(0, Math.Min(255, alpha))
            Dim col As Color = Color.FromArgb(alpha, Color.Orange)
            Using b As New SolidBrush(col)
                g.FillEllipse(b, Position.X - r / 2, Position.Y - r / 2, r, r)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Windows Forms requires a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Run shows the form and processes its messages until the window is closed.
        Application.Run(New Form1())
    End Sub

End Class

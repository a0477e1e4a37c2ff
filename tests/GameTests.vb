''' <summary>
''' Plays the real Form1 as Windows Forms does: keys go through Control's OnKeyDown and OnKeyUp,
''' and each tick through the game timer's OnTick, so the handlers that Sub New wires run.
''' </summary>
Public Class GameTests
    ''' <summary>
    ''' Non-public instance flags let reflection reach the protected key and tick handlers and the
    ''' private fields of Form1.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' Integer values that AddEnemy converts into members of Form1's nested EnemyType enum.
    ''' </summary>
    Private Const Light As Integer = 0, Medium As Integer = 1

    ''' <summary>
    ''' xUnit constructs the test class anew for each Fact, so every test starts with a fresh,
    ''' unstarted game.
    ''' </summary>
    Private ReadOnly game As New Form1()

    '-------------------- Reflection helper --------------------
    Private Shared Sub Raise(owner As Type, target As Object, name As String, e As EventArgs)
        ' The method is looked up on the base type that declares it, such as Control or Timer, and
        ' then invoked on the derived instance with e as its only argument.
        owner.GetMethod(name, Hidden).Invoke(target, {e})
    End Sub

    Private Function State(name As String) As Object
        ' The result is typed Object, so member calls on it elsewhere in this class, such as Add,
        ' Position or Count, are late-bound.
        Return GetType(Form1).GetField(name, Hidden).GetValue(game)
    End Function

    Private Sub SetState(name As String, value As Object)
        GetType(Form1).GetField(name, Hidden).SetValue(game, value)
    End Sub

    Private Sub Down(k As Keys)
        Raise(GetType(Control), game, "OnKeyDown", New KeyEventArgs(k))
    End Sub

    Private Sub Up(k As Keys)
        Raise(GetType(Control), game, "OnKeyUp", New KeyEventArgs(k))
    End Sub

    Private Sub Press(k As Keys)
        Down(k)
        Up(k)
    End Sub

    Private Sub Tick(Optional count As Integer = 1)
        For i = 1 To count
            ' The timer is read from Form1's field on every pass and its OnTick is invoked
            ' directly, so the game's tick handler runs whether or not the timer is enabled.
            Raise(GetType(Timer), State("gameTimer"), "OnTick", EventArgs.Empty)
        Next
    End Sub

    Private Function AddEnemy(kind As Integer, x As Single, y As Single) As Object
        Dim enemyKind = [Enum].ToObject(GetType(Form1).GetNestedType("EnemyType", Hidden), kind)
        ' The constructor receives the position, the enemy kind and a final argument of 1, in that
        ' order.
        Dim en = Activator.CreateInstance(GetType(Form1).GetNestedType("Enemy", Hidden), New PointF(x, y), enemyKind, 1)
        State("enemies").Add(en)
        Return en
    End Function

    Private Function Ship() As PointF
        Return State("playerShip").Position
    End Function

    ''' <summary>Holds the keys for one tick, releases them for another, and returns the move.</summary>
    Private Function Moved(ParamArray held As Keys()) As PointF
        Dim before = Ship()
        For Each k In held
            Down(k)
        Next
        ' One tick with the keys down and one after release, so any drift on the release tick also
        ' counts in the returned move.
        Tick()
        For Each k In held
            Up(k)
        Next
        Tick()
        Return New PointF(Ship().X - before.X, Ship().Y - before.Y)
    End Function

    Private Function Hud(line As Integer) As String
        ' The tests read the score, lives and level labels as Controls 0, 1 and 2.
        Return game.Controls(line).Text
    End Function

    '-------------------- Jobs --------------------
    <Fact>
    Public Sub EnterStartsTheGameAndNothingFiresBefore()
        Press(Keys.Space)
        Assert.Empty(State("bullets"))
        Assert.False(State("isRunning"))
        Press(Keys.Enter)
        Assert.True(State("isRunning"))
        Assert.True(State("gameTimer").Enabled)
    End Sub

    <Fact>
    Public Sub ArrowsAndWasdMoveTheShipInsideTheWindow()
        Press(Keys.Enter)
        Dim keyPairs = {Keys.Left, Keys.A, Keys.Right, Keys.D, Keys.Up, Keys.W, Keys.Down, Keys.S}
        ' Each arrow and its WASD twin share one expected move through i \ 2; for example, i = 3
        ' (D) gives moves(1), which is (5.5, 0).
        Dim moves = {New PointF(-5.5F, 0), New PointF(5.5F, 0), New PointF(0, -5.5F), New PointF(0, 5.5F)}
        For i = 0 To keyPairs.Length - 1
            Assert.Equal(moves(i \ 2), Moved(keyPairs(i)))
        Next
        Dim diagonal = Moved(Keys.Right, Keys.Up)
        ' A diagonal is scaled so the step length stays 5.5: each axis moves 5.5 / √2 ≈ 3.8891,
        ' compared to four decimal places.
        Assert.Equal(5.5 / Math.Sqrt(2), diagonal.X, 4)
        Assert.Equal(-5.5 / Math.Sqrt(2), diagonal.Y, 4)
        Assert.Equal(PointF.Empty, Moved(Keys.Left, Keys.Right))

        ' Out-of-bounds positions are pulled back to a 20-pixel margin on the next tick, giving
        ' (20, 580) and (780, 20).
        State("playerShip").Position = New PointF(-100, 900)
        Tick()
        Assert.Equal(New PointF(20, 580), Ship())
        State("playerShip").Position = New PointF(1000, -100)
        Tick()
        Assert.Equal(New PointF(780, 20), Ship())
    End Sub

    <Fact>
    Public Sub SpaceFiresOneBulletPerCooldown()
        Press(Keys.Enter)
        Press(Keys.Space)
        Dim bullets = State("bullets")
        Assert.Equal(New PointF(400, 496), bullets(0).Position)
        ' After nine ticks the cooldown still blocks a shot; the tenth tick lets the next Space
        ' fire.
        Tick(9)
        Press(Keys.Space)
        Assert.Equal(1, bullets.Count)
        Tick()
        Press(Keys.Space)
        Assert.Equal(2, bullets.Count)

        ' A bullet at y = -45 is dropped on the next tick.
        bullets(0).Position = New PointF(400, -45)
        Tick()
        Assert.Equal(1, bullets.Count)
    End Sub

    <Fact>
    Public Sub HitsKillEnemiesScoreAndRaiseTheLevel()
        Press(Keys.Enter)
        AddEnemy(Light, 400, 470)
        Press(Keys.Space)
        Tick()
        Assert.Empty(State("enemies"))
        Assert.Equal("Score: 10", Hud(0))
        ' The explosion lasts through the hit tick plus 17 more and is gone on the one after.
        Tick(17)
        Assert.Single(State("explosions"))
        Tick()
        Assert.Empty(State("explosions"))

        Dim heavier = AddEnemy(Medium, 400, 300)
        heavier.Velocity = PointF.Empty
        ' The stopped medium enemy takes three hits, and 20 ticks per shot give the bullet time to
        ' arrive and the cooldown time to pass.
        For shot = 1 To 3
            Assert.True(State("enemies").Contains(heavier))
            Press(Keys.Space)
            Tick(20)
        Next
        Assert.False(State("enemies").Contains(heavier))
        ' 10 for the light kill plus 25 for the medium one.
        Assert.Equal(35, State("score"))

        ' 90 plus the 10-point kill reaches 100, which raises the level to 2.
        SetState("score", 90)
        AddEnemy(Light, 400, 470)
        Press(Keys.Space)
        Tick()
        Assert.Equal("Level: 2", Hud(2))
    End Sub

    <Fact>
    Public Sub EnemiesSpawnFasterByLevelAndLeaveOffScreen()
        Press(Keys.Enter)
        ' At level 1 the first enemy appears on tick 40; at level 20 the next appears after 12
        ' ticks.
        Tick(39)
        Assert.Empty(State("enemies"))
        Tick()
        Assert.Single(State("enemies"))
        SetState("level", 20)
        Tick(11)
        Assert.Single(State("enemies"))
        Tick()
        Assert.Equal(2, State("enemies").Count)

        State("enemies").Clear()
        ' Only the enemy at (400, 100) stays; y = 650, x = -101 and x = 901 are removed in one
        ' tick.
        Dim inside = AddEnemy(Light, 400, 100)
        AddEnemy(Light, 400, 650)
        AddEnemy(Light, -101, 100)
        AddEnemy(Light, 901, 100)
        Tick()
        Assert.Equal(inside, Assert.Single(State("enemies")))
    End Sub

    <Fact>
    Public Sub CollisionsCostLivesUntilGameOverAndEnterRestarts()
        Press(Keys.Enter)
        Dim ship = State("playerShip")
        ' The enemy overlaps the ship, so the tick costs one life and removes the enemy.
        AddEnemy(Light, 400, 500)
        Tick()
        Assert.Equal(4, ship.Lives)
        Assert.Empty(State("enemies"))

        ship.Lives = 1
        AddEnemy(Light, 400, 500)
        Tick()
        Assert.False(State("isRunning"))
        Assert.False(State("gameTimer").Enabled)
        Assert.Equal("Lives: 0", Hud(1))

        SetState("score", 50)
        SetState("level", 3)
        ' Enter after game over resets score, lives and level before running again.
        Press(Keys.Enter)
        Assert.True(State("isRunning"))
        Assert.Equal({"Score: 0", "Lives: 5", "Level: 1"}, {Hud(0), Hud(1), Hud(2)})
    End Sub

    <Fact>
    Public Sub PFreezesAndResumesOnlyARunningGame()
        ' P is ignored while the game is not running.
        Press(Keys.P)
        Assert.False(State("isPaused"))
        Press(Keys.Enter)
        ' Right stays held through the pause: the paused tick leaves X at 400, and the tick after
        ' resuming moves it 5.5.
        Down(Keys.Right)
        Press(Keys.P)
        Tick()
        Assert.Equal(400, Ship().X)
        Press(Keys.P)
        Tick()
        Assert.Equal(405.5, Ship().X)
    End Sub
End Class

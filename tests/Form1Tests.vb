' One test a job of the game, each through Form1 as the game builds it.
Public Class Form1Tests
    <Fact>
    Public Sub StartShowsTheShipTheHudAndTheScrollingBackground()
        Using f = NewGame()
            Assert.Equal("Vanguard (VB.NET)", f.Text)
            Assert.Equal(New Size(800, 600), f.ClientSize)
            Assert.Equal(New PointF(100, 290), Field(f, "playerPos"))
            Assert.Equal(0, Field(f, "score"))
            Assert.Equal(3, Field(f, "playerLives"))
            Using shot = Paint(f)
                ' The HUD check looks for any pure white pixel in the 100 by 40 block from (8, 8),
                ' so it does not depend on the exact layout of the text.
                Dim hud = From x In Enumerable.Range(8, 100), y In Enumerable.Range(8, 40)
                          Where shot.GetPixel(x, y).ToArgb() = Color.White.ToArgb()
                Assert.NotEmpty(hud)
            End Using
            ' The one paint above has left the first zone's offset at 2, and one more paint makes
            ' it 4, so each paint moves the background by 2.
            Assert.Equal(2, Field(f, "zones")(0).Offset)
            Paint(f).Dispose()
            Assert.Equal(4, Field(f, "zones")(0).Offset)
        End Using
    End Sub

    <Fact>
    Public Sub MoveTakesSixPixelsATickNormalisedDiagonallyAndStaysInTheWindow()
        Using f = NewGame()
            Press(f, Keys.D)
            Tick(f)
            ' One tick with D held moves the ship 6 to the right, from 100 to 106.
            Assert.Equal(New PointF(106, 290), Field(f, "playerPos"))
            Press(f, Keys.S)
            Tick(f)
            Dim pos As PointF = Field(f, "playerPos")
            ' With D and S both held, each axis gets 6 / √2 ≈ 4.243, so the diagonal step is still
            ' 6 long rather than 6√2.
            Assert.Equal(106 + 6 / Math.Sqrt(2), pos.X, 0.001)
            Assert.Equal(290 + 6 / Math.Sqrt(2), pos.Y, 0.001)
            Release(f, Keys.D)
            Release(f, Keys.S)
            Press(f, Keys.Left)
            Press(f, Keys.Up)
            ' About 25 ticks would reach the corner, so 100 ticks test the clamp at (0, 0) rather
            ' than the movement.
            Tick(f, 100)
            Assert.Equal(New PointF(0, 0), Field(f, "playerPos"))
            Release(f, Keys.Left)
            Release(f, Keys.Up)
            Press(f, Keys.Right)
            Press(f, Keys.Down)
            Tick(f, 200)
            ' 770 and 580 are 30 and 20 short of the 800 by 600 client area, where the ship is
            ' expected to stop.
            Assert.Equal(New PointF(770, 580), Field(f, "playerPos"))
        End Using
    End Sub

    <Fact>
    Public Sub EachArrowFiresFromTheShipsCentreAndBulletsOffScreenAreDropped()
        Using f = NewGame()
            ' Each arrow fires one bullet, in the order left, right, up, down, which is the order
            ' bullets(0) to bullets(3) are checked in.
            For Each key In {Keys.Left, Keys.Right, Keys.Up, Keys.Down}
                Press(f, key)
                Release(f, key)
            Next
            Dim bullets = Field(f, "bullets")
            ' Bullets start at the ship's position (100, 290) plus 15 and 10, then move 10 a tick
            ' in their arrow's direction.
            Assert.Equal(New PointF(115, 300), bullets(0).Pos)
            Tick(f)
            Assert.Equal(New PointF(105, 300), bullets(0).Pos)
            Assert.Equal(New PointF(125, 300), bullets(1).Pos)
            Assert.Equal(New PointF(115, 290), bullets(2).Pos)
            Assert.Equal(New PointF(115, 310), bullets(3).Pos)
            ' After 33 ticks the left, up and down bullets are at x −215, y −30 and y 630, all
            ' outside the window, while the right one is at 115 + 330 = 445.
            Tick(f, 32)
            Assert.Equal(New PointF(445, 300), Assert.Single(bullets).Pos)
            ' Forty more ticks take it to 845, past the 800-wide window.
            Tick(f, 40)
            Assert.Empty(bullets)
        End Using
    End Sub

    <Fact>
    Public Sub SpawnTimerBringsEnemiesThatDriftLeftBounceAndShowTheirHp()
        Using f = NewGame()
            Assert.Equal(1000, Field(f, "spawnTimer").Interval)
            ' The handler is run directly because NewGame stopped the spawn timer.
            Run(f, "SpawnEnemyTick", f, EventArgs.Empty)
            Dim en = Field(f, "enemies")(0)
            Assert.Equal(840.0F, en.Pos.X)
            Assert.InRange(CSng(en.Pos.Y), 40.0F, 559.0F)
            Assert.InRange(CSng(en.Vel.X), -4.0F, -2.0F)
            Assert.InRange(CInt(en.HP), 1, 3)
            ' Starting at y 11 with vertical speed −1.5, one tick lands it at 9.5, and the
            ' vertical speed is expected to be already reversed on that tick, with the horizontal
            ' speed unchanged.
            en.Pos = New PointF(400, 11)
            en.Vel = New PointF(-2, -1.5F)
            Tick(f)
            Assert.Equal(New PointF(398, 9.5F), en.Pos)
            Assert.Equal(New PointF(-2, 1.5F), en.Vel)
            Dim colours = {Color.LightCoral, Color.Orange, Color.OrangeRed}
            ' Each pass adds another enemy at the same spot without removing the earlier ones, so
            ' the pixel must show the newest enemy's colour.
            For hp = 1 To 3
                PlaceEnemy(f, 400, 300, hp)
                Using shot = Paint(f)
                    Assert.Equal(colours(hp - 1).ToArgb(), shot.GetPixel(400, 300).ToArgb())
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub HitTakesOneHpForTwentyFiveAndKillGivesHundredAndAFadingExplosion()
        Using f = NewGame()
            Dim en = PlaceEnemy(f, 300, 300, 2)
            Press(f, Keys.Right)
            Release(f, Keys.Right)
            ' The bullet starts at x 115 and moves 10 a tick, so it is at 305 after 19 ticks, and
            ' 20 ticks are enough to reach the enemy at 300.
            Tick(f, 20)
            Assert.Equal(1, en.HP)
            Assert.Equal(25, Field(f, "score"))
            Assert.Empty(Field(f, "bullets"))
            Press(f, Keys.Right)
            Release(f, Keys.Right)
            Tick(f, 20)
            Assert.Empty(Field(f, "enemies"))
            ' 125 is the 25 from the first hit plus 100 for the kill; the kill's hit does not add
            ' 25 as well.
            Assert.Equal(125, Field(f, "score"))
            Dim explosions = Field(f, "explosions")
            Assert.Equal(25, explosions(0).Particles.Count)
            Tick(f, 40)
            Assert.Empty(explosions)
        End Using
    End Sub

    <Fact>
    Public Sub AnEnemyThatEscapesOrTouchesTheShipCostsALife()
        Using f = NewGame()
            ' One tick takes it from −39 to −41, which must count as escaped.
            PlaceEnemy(f, -39, 300).Vel = New PointF(-2, 0)
            Tick(f)
            Assert.Equal(2, Field(f, "playerLives"))
            Assert.Empty(Field(f, "enemies"))
            ' Placed on the ship's centre, this enemy costs a life without scoring.
            Dim en = PlaceEnemy(f, 115, 300)
            Tick(f)
            Assert.Equal(1, Field(f, "playerLives"))
            Assert.Equal(0, Field(f, "score"))
            Assert.False(en.Alive)
        End Using
    End Sub

    <Fact>
    Public Sub BossComesAtThreeThousandHoversFiresAndFallsToFiftyHits()
        Using f = NewGame()
            SetField(f, "score", 3000)
            ' 1000 lives keep boss bullets from ending the game during the ticks below.
            SetField(f, "playerLives", 1000)
            Tick(f)
            Dim boss = Field(f, "boss")
            Assert.Equal(New PointF(948, 300), boss.Pos)
            ' These ticks carry the boss the 348 pixels from 948 to 600, where the loop below
            ' expects x to stay fixed.
            Tick(f, 175)
            Dim ys As New List(Of Single)
            ' 600 steps of 1.5 cover 900 pixels, enough to go from 300 to one turning point and
            ' across to the other.
            For i = 1 To 600
                Tick(f)
                Assert.Equal(600.0F, boss.Pos.X)
                ys.Add(boss.Pos.Y)
            Next
            ' It turns one 1.5 px step past 50 and ClientSize.Height - 50.
            Assert.InRange(ys.Min(), 48.0F, 50.0F)
            Assert.InRange(ys.Max(), 550.0F, 552.0F)
            ' The ship never moves from (100, 290), so at least one boss shot must reach it.
            Assert.True(Field(f, "playerLives") < 1000, "no boss bullet hit the ship")
            ' The boss is centred and held still so that every shot fired from the ship's centre
            ' at y 300 hits it.
            boss.Pos = New PointF(600, 300)
            boss.Vel = New PointF(0, 0)
            For i = 1 To 49
                Press(f, Keys.Right)
                Release(f, Keys.Right)
            Next
            Tick(f, 45)
            Assert.True(boss.Alive)
            Assert.Equal(10, boss.HP)
            ' This press is not followed by a release, unlike the 49 shots above.
            Press(f, Keys.Right)
            Tick(f, 45)
            Assert.False(boss.Alive)
            ' The total is 5000 above the 3000 set at the start, counting all the hits and the
            ' kill.
            Assert.Equal(8000, Field(f, "score"))
            ' The explosions are read as a plain IEnumerable so that each one's Particles.Count
            ' can be read late-bound.
            Assert.Contains(80, DirectCast(Field(f, "explosions"), IEnumerable).Cast(Of Object)().Select(Function(ex) CInt(ex.Particles.Count)))
        End Using
    End Sub

    <Fact>
    Public Sub GameOverStopsTheTimersAndYesStartsANewGame()
        Using f = NewGame()
            SetField(f, "score", 3000)
            Run(f, "SpawnBoss")
            ' The last life goes to a boss bullet, so the new game starts inside the loop over them.
            Dim bossBullets = Field(f, "bossBullets")
            ' Bullet is a private nested type, so it is built by reflection. It sits still on the
            ' ship's centre.
            bossBullets.Add(Activator.CreateInstance(GetType(Form1).GetNestedType("Bullet", BindingFlags.NonPublic), New PointF(115, 300), New PointF(0, 0)))
            ' With 3 lives this hit cannot end the game; LoseLastLife sets the lives to 1 before
            ' its tick.
            Run(f, "UpdateBossBullets")
            Dim box = LoseLastLife(f, DialogResult.Yes)
            Assert.Contains("GAME OVER" & vbCrLf & "Score: 3000" & vbCrLf & "Retry?", box)
            ' The box is answered while it is open, so neither game timer may be running at that
            ' point.
            Assert.DoesNotContain("timer ran", box)
            Assert.Equal(0, Field(f, "score"))
            Assert.Equal(3, Field(f, "playerLives"))
            Assert.Null(Field(f, "boss"))
            Assert.Empty(Field(f, "bossBullets"))
            Assert.Empty(Field(f, "explosions"))
            Assert.True(Field(f, "gameTimer").Enabled AndAlso Field(f, "spawnTimer").Enabled)
            ' The restarted timers are stopped so that they do not keep ticking after the test.
            Field(f, "gameTimer").Stop()
            Field(f, "spawnTimer").Stop()
        End Using
    End Sub

    <Fact>
    Public Sub GameOverNoClosesTheWindow()
        Using f = NewGame()
            ' The form is shown so that closing it, as the No answer does, disposes it.
            f.Show()
            ' This enemy on the ship's centre takes the last life on LoseLastLife's tick.
            PlaceEnemy(f, 115, 300)
            LoseLastLife(f, DialogResult.No)
            Assert.True(f.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub RStartsANewGameWithoutTheLastBoss()
        Using f = NewGame()
            SetField(f, "score", 3000)
            SetField(f, "playerLives", 1000)
            Press(f, Keys.S)
            Do
                Tick(f)
            Loop Until Field(f, "bossBullets").Count > 0
            Release(f, Keys.S)
            PlaceEnemy(f, 400, 300)
            ' An explosion is added directly so that the reset must clear it too.
            Run(f, "CreateExplosion", New PointF(400, 300), 20)
            Press(f, Keys.Up)
            Press(f, Keys.R)
            ' No tick runs between R and these checks, so the held Up key cannot have moved the
            ' ship yet.
            Assert.Equal(New PointF(100, 290), Field(f, "playerPos"))
            Assert.Equal(0, Field(f, "score"))
            Assert.Equal(3, Field(f, "playerLives"))
            Assert.Empty(Field(f, "enemies"))
            Assert.Empty(Field(f, "bullets"))
            Assert.Null(Field(f, "boss"))
            Assert.Empty(Field(f, "bossBullets"))
            Assert.Empty(Field(f, "explosions"))
            Release(f, Keys.Up)
            ' After the reset, a score of 3000 must again bring a boss at its spawn point on the
            ' next tick.
            SetField(f, "score", 3000)
            Tick(f)
            Assert.Equal(New PointF(948, 300), Field(f, "boss").Pos)
        End Using
    End Sub

    ' With the game's timers running, loses the last life on the next tick, and answers GAME OVER's box from a timer that ticks in
    ' the box's own loop. Returns the strings the box holds, and "timer ran" if a game timer ran.
    Private Function LoseLastLife(f As Form1, answer As DialogResult) As List(Of String)
        Dim seen As New List(Of String)
        ' A Windows Forms timer ticks through the message loop, so it still fires while the modal
        ' box runs its own loop.
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick,
                Sub()
                    ' The box is the first open form other than f; until it appears, the handler
                    ' returns and waits for the next tick.
                    Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(o) o IsNot f)
                    If box Is Nothing Then Return
                    ' The timer is stopped at once so that only one box is answered.
                    answerer.Stop()
                    ' Every private string field of the box is collected, so its message is read
                    ' without a public property.
                    For Each fi In box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
                        If TypeOf fi.GetValue(box) Is String Then seen.Add(fi.GetValue(box))
                    Next
                    If Field(f, "gameTimer").Enabled OrElse Field(f, "spawnTimer").Enabled Then seen.Add("timer ran")
                    ' Setting DialogResult on a modal form closes it, and that value is returned
                    ' from its ShowDialog.
                    box.DialogResult = answer
                End Sub
            SetField(f, "playerLives", 1)
            Field(f, "gameTimer").Start()
            Field(f, "spawnTimer").Start()
            answerer.Start()
            ' The tick returns only after the box has been answered, so the answerer must be
            ' started before it.
            Tick(f)
        End Using
        Return seen
    End Function
End Class

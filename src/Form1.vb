Public Class Form1
    ' --- Constants / Config
    Private Const TICK_MS As Integer = 20
    Private Const PLAYER_SPEED As Integer = 6
    Private Const BULLET_SPEED As Integer = 10
    Private Const ENEMY_SPEED As Integer = 2

    Private ReadOnly explosions As List(Of Explosion) = New List(Of Explosion)()
    ' --- Timers
    Private ReadOnly gameTimer As Timer ' main tick (moves entities, checks collisions)
    Private ReadOnly spawnTimer As Timer ' spawns enemies periodically

    ' --- Randomness
    Private ReadOnly rand As New Random()

    ' --- Player state
    Private playerPos As PointF                ' top-left origin for drawing simplicity
    Private ReadOnly playerSize As New SizeF(30, 20)
    Private playerLives As Integer = 5
    Private score As Integer = 0

    ' --- Game entities and input state
    Private bullets As List(Of Bullet)
    Private enemies As List(Of Enemy)
    Private zones As List(Of ZoneSegment)
    Private ReadOnly keysDown As New HashSet(Of Keys)

    ' --- Boss state
    Private boss As Enemy = Nothing
    Private bossBullets As List(Of Bullet)

    Public Sub New()
        Me.Text = "Vanguard (VB.NET)"
        ' ClientSize is set before InitGameData because the starting position is computed from it.
        Me.ClientSize = New Size(800, 600)
        Me.DoubleBuffered = True
        Me.BackColor = Color.Black
        Me.StartPosition = FormStartPosition.CenterScreen
        CenterToScreen()

        ' initialize game data, timers, etc.
        InitGameData()

        ' Game timer
        gameTimer = New Timer With {.Interval = TICK_MS}
        AddHandler gameTimer.Tick, AddressOf GameTick
        gameTimer.Start()

        ' Enemy spawn timer
        spawnTimer = New Timer With {.Interval = 1000} ' spawn every second
        AddHandler spawnTimer.Tick, AddressOf SpawnEnemyTick
        spawnTimer.Start()

        ' Input handling
        AddHandler Me.KeyDown, AddressOf OnKeyDown
        AddHandler Me.KeyUp, AddressOf OnKeyUp
    End Sub

    Private Sub InitGameData()
        bullets = New List(Of Bullet)()
        enemies = New List(Of Enemy)()
        zones = New List(Of ZoneSegment) From {
            New ZoneSegment(0, Color.DarkSlateBlue, Color.MidnightBlue), ' Surface
            New ZoneSegment(0, Color.DarkGreen, Color.FromArgb(0, 64, 0)) ' Base
        }
        ' This needs ClientSize already set. At 600 high the ship starts at Y 290, vertically
        ' centred.
        playerPos = New PointF(100, (Me.ClientSize.Height / 2) - (playerSize.Height / 2))
        ' This runs from the constructor after the field initializers, so a game starts with 3
        ' lives, not the field's 5.
        playerLives = 3
        score = 0
        boss = Nothing
        bossBullets = New List(Of Bullet)()
        explosions.Clear()
    End Sub

    ' Key tracking for multi-key movement & firing
    Private Sub OnKeyDown(sender As Object, e As KeyEventArgs)
        If Not keysDown.Contains(e.KeyCode) Then keysDown.Add(e.KeyCode)

        ' Fire logic: arrow keys fire in direction of key
        Select Case e.KeyCode
            Case Keys.Up, Keys.Down, Keys.Left, Keys.Right
                ' Windows repeats KeyDown while a key is held, so holding an arrow fires a bullet
                ' on each repeat.
                FireBullet(e.KeyCode)
        End Select

        ' R resets the game data while both timers keep running.
        If e.KeyCode = Keys.R Then ResetGame()
    End Sub

    Private Sub OnKeyUp(sender As Object, e As KeyEventArgs)
        If keysDown.Contains(e.KeyCode) Then keysDown.Remove(e.KeyCode)
    End Sub

    ' --- Core update loop ---
    Private Sub GameTick(sender As Object, e As EventArgs)
        ' Update positions / state
        UpdatePlayer()
        UpdateBullets()
        UpdateEnemies()
        UpdateExplosions()

        ' CheckCollisions must run after UpdateBullets, because a bullet's Rect is only set there.
        ' A bullet fired since the last tick has an empty Rect until then.
        CheckCollisions()
        ' Spawn boss if score passes threshold and none exists
        If boss Is Nothing AndAlso score >= 3000 Then
            ' A defeated boss stays assigned with Alive False, so this fires at most once a game;
            ' InitGameData clears boss for the next game.
            SpawnBoss()
        End If

        ' Update boss & its bullets
        If boss IsNot Nothing Then
            UpdateBoss()
            UpdateBossBullets() ' boss bullets movement
        End If

        Invalidate()
    End Sub

    ' Moves player based on keysDown and clamps to client area
    Private Sub UpdatePlayer()
        Dim dx As Single = 0, dy As Single = 0
        ' Arrow keys both move the ship and fire, since OnKeyDown also passes them to FireBullet.
        If keysDown.Contains(Keys.A) OrElse keysDown.Contains(Keys.Left) Then dx -= 1
        If keysDown.Contains(Keys.D) OrElse keysDown.Contains(Keys.Right) Then dx += 1
        If keysDown.Contains(Keys.W) OrElse keysDown.Contains(Keys.Up) Then dy -= 1
        If keysDown.Contains(Keys.S) OrElse keysDown.Contains(Keys.Down) Then dy += 1

        If dx <> 0 OrElse dy <> 0 Then
            ' Normalize diagonal movement
            Dim mag = CSng(Math.Sqrt(dx * dx + dy * dy))
            ' Dividing by the magnitude keeps speed at PLAYER_SPEED in every direction. Diagonally
            ' mag is about 1.414, giving about 4.24 per axis instead of 6.
            dx = dx / mag * PLAYER_SPEED
            dy = dy / mag * PLAYER_SPEED

            playerPos = New PointF(
            Math.Max(0, Math.Min(playerPos.X + dx, Me.ClientSize.Width - playerSize.Width)),
            Math.Max(0, Math.Min(playerPos.Y + dy, Me.ClientSize.Height - playerSize.Height))
            )
        End If
    End Sub

    ' Create a bullet from player in the direction of key pressed
    Private Sub FireBullet(k As Keys)
        Dim dir As PointF
        Select Case k
            Case Keys.Up : dir = New PointF(0, -1)
            Case Keys.Down : dir = New PointF(0, 1)
            Case Keys.Left : dir = New PointF(-1, 0)
            Case Keys.Right : dir = New PointF(1, 0)
            Case Else : Exit Sub
        End Select

        ' Bullet starts at player center
        Dim start = New PointF(playerPos.X + playerSize.Width / 2, playerPos.Y + playerSize.Height / 2)
        bullets.Add(New Bullet(start, dir))
    End Sub

    Private Sub UpdateBullets()
        For Each b In bullets
            If Not b.Alive Then Continue For
            b.Pos = New PointF(b.Pos.X + b.Dir.X * BULLET_SPEED, b.Pos.Y + b.Dir.Y * BULLET_SPEED)
            ' Rect is the 6x6 box centred on Pos, used both for hits and for drawing. It is only
            ' set here.
            b.Rect = New RectangleF(b.Pos.X - 3, b.Pos.Y - 3, 6, 6)
            ' Kill bullets that exit the screen
            If b.Pos.X < -20 OrElse b.Pos.X > Me.ClientSize.Width + 20 OrElse b.Pos.Y < -20 OrElse b.Pos.Y > Me.ClientSize.Height + 20 Then
                b.Alive = False
            End If
        Next
        ' Dead entries are removed after the loop, because removing from a List inside its For
        ' Each throws InvalidOperationException.
        bullets.RemoveAll(Function(x) Not x.Alive)
    End Sub

    ' --- Enemy spawn / logic ---
    Private Sub SpawnEnemyTick(sender As Object, e As EventArgs)
        SpawnEnemy()
    End Sub

    Private Sub SpawnEnemy()
        ' Spawn enemy at right edge with semi-random Y and velocity
        Dim x As Single = Me.ClientSize.Width + 40
        ' Y lies in [40, ClientSize.Height - 40), which is 40..559 at 600 high. X starts 40 pixels
        ' past the right edge so the enemy enters from off screen.
        Dim y As Single = rand.Next(40, Me.ClientSize.Height - 40)
        ' vx falls in (-4, -2] pixels per tick and vy in [-1.5, 1.5), so an enemy drifts left
        ' while bouncing between the bounds in UpdateEnemies.
        Dim vx As Single = -(ENEMY_SPEED + CSng(rand.NextDouble() * 2)) ' moving left faster
        Dim vy As Single = CSng((rand.NextDouble() - 0.5) * 3)
        ' About 10% of enemies get 3 HP. Of the rest, 20% get 2 HP (18% overall), and the
        ' remaining 72% get 1.
        Dim hp As Integer = If(rand.NextDouble() < 0.1, 3, If(rand.NextDouble() < 0.2, 2, 1))

        Dim enemy As New Enemy(New PointF(x, y), New PointF(vx, vy))
        enemy.HP = hp
        enemies.Add(enemy)
    End Sub

    Private Sub UpdateEnemies()
        For Each en In enemies
            If Not en.Alive Then Continue For
            en.Pos = New PointF(en.Pos.X + en.Vel.X, en.Pos.Y + en.Vel.Y)
            ' Simple vertical bounce
            If en.Pos.Y < 10 OrElse en.Pos.Y > Me.ClientSize.Height - 30 Then
                ' Vertical velocity flips when Y leaves 10..ClientSize.Height - 30, which is 570
                ' at 600 high.
                en.Vel = New PointF(en.Vel.X, -en.Vel.Y)
            End If

            ' If enemy left the screen, remove and penalize
            If en.Pos.X < -40 Then
                ' An enemy counts as escaped once its centre is 40 pixels past the left edge, and
                ' each escape costs a life.
                en.Alive = False
                ' life penalty when enemy escapes
                playerLives -= 1
                If playerLives <= 0 Then GameOver()
            End If
        Next
        enemies.RemoveAll(Function(x) Not x.Alive)
    End Sub

    ' --- Collision detection ---
    Private Sub CheckCollisions()
        ' Player bounding box (top-left based)
        Dim playerRect As New RectangleF(playerPos.X, playerPos.Y, playerSize.Width, playerSize.Height)

        ' Bullet vs Enemy
        For Each b In bullets
            If Not b.Alive Then Continue For
            For Each en In enemies
                If Not en.Alive Then Continue For
                ' Simple circular-ish hit check using enemy center
                Dim enemyCircle As New RectangleF(en.Pos.X - 12, en.Pos.Y - 12, 24, 24)
                If enemyCircle.IntersectsWith(b.Rect) Then
                    ' Bullet hits enemy
                    en.HP -= 1
                    b.Alive = False
                    ' A kill gives 100 and each non-lethal hit gives 25, so a 3 HP enemy is worth
                    ' 150 in total.
                    If en.HP <= 0 Then
                        en.Alive = False
                        ' enemy destroyed
                        score += 100
                        CreateExplosion(en.Pos, 25)
                    Else
                        ' only damaged
                        score += 25
                    End If
                    ' A bullet damages at most one enemy per tick.
                    Exit For
                End If
            Next
            ' when bullet reach the boss

            If b.Alive AndAlso boss IsNot Nothing AndAlso boss.Alive Then
                Dim bossCircle As New RectangleF(boss.Pos.X - 60, boss.Pos.Y - 60, 120, 120)
                If bossCircle.IntersectsWith(b.Rect) Then
                    ' Each boss hit removes 10 HP, so the 500 HP set in SpawnBoss takes 50 hits.
                    boss.HP -= 10
                    b.Alive = False
                    If boss.HP <= 0 Then
                        boss.Alive = False
                        CreateExplosion(boss.Pos, 80)
                        score += 5000
                    End If
                End If
            End If

        Next

        ' Boss bullets vs player
        For Each bb In bossBullets
            If Not bb.Alive Then Continue For
            If bb.Rect.IntersectsWith(playerRect) Then
                ' boss bullet hits player (player takes damage)
                bb.Alive = False
                playerLives -= 1
                CreateExplosion(playerPos, 50)
                If playerLives <= 0 Then GameOver()
            End If
        Next

        ' Enemy vs player collisions (player takes damage when touched)
        For Each en In enemies
            If Not en.Alive Then Continue For
            Dim enemyCircle As New RectangleF(en.Pos.X - 12, en.Pos.Y - 12, 24, 24)
            If enemyCircle.IntersectsWith(playerRect) Then
                ' Player takes collision damage - explosion at enemy's center
                CreateExplosion(en.Pos, 20)
                ' Touching the player destroys the enemy without awarding score.
                en.Alive = False
                playerLives -= 1
                If playerLives <= 0 Then GameOver()
            End If
        Next
    End Sub

    Private Sub ResetGame()
        InitGameData()
    End Sub

    Private Sub GameOver()
        If IsDisposed Then Return
        ' Both timers stop before the modal box, because MessageBox pumps messages and Timer ticks
        ' would otherwise keep running the game under the dialog.
        gameTimer.Stop()
        spawnTimer.Stop()
        Dim dr = MessageBox.Show("GAME OVER" & vbCrLf & $"Score: {score}" & vbCrLf & "Retry?", "Vanguard", MessageBoxButtons.YesNo)
        If dr = DialogResult.Yes Then
            InitGameData()
            gameTimer.Start()
            spawnTimer.Start()
        Else
            Me.Close()
        End If
    End Sub

    ' --- Rendering ---
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics

        ' Draw zones with simple parallax/scroll effect
        DrawZones(g)

        ' Draw player
        DrawPlayer(g)

        ' Draw bullets
        For Each b In bullets
            g.FillEllipse(Brushes.Yellow, b.Rect)
        Next

        ' Draw enemies (simple circles)
        For Each en In enemies
            Dim col = If(en.HP = 3, Color.OrangeRed, If(en.HP = 2, Color.Orange, Color.LightCoral))
            Dim rect As New RectangleF(en.Pos.X - 12, en.Pos.Y - 12, 24, 24)
            Using b As New SolidBrush(col)
                g.FillEllipse(b, rect)
            End Using
        Next

        ' Draw explosions (simple particles that fade out)
        For Each ex In explosions
            For Each p In ex.Particles
                If p.Life > 0 Then
                    ' Alpha is Life*10 capped at 255, so a particle stays opaque until Life drops
                    ' to 25 and then fades over its last 25 ticks.
                    Dim alpha As Integer = Math.Min(255, Math.Max(0, p.Life * 10))
                    Using b As New SolidBrush(Color.FromArgb(alpha, p.Color.R, p.Color.G, p.Color.B))
                        g.FillEllipse(b, p.Pos.X, p.Pos.Y, 4, 4)
                    End Using
                End If
            Next
        Next
        ' Draw boss
        If boss IsNot Nothing AndAlso boss.Alive Then
            ' body (simple big red circle for placeholder art)
            Dim bossRect As New RectangleF(boss.Pos.X - 60, boss.Pos.Y - 60, 120, 120)
            Using b As New SolidBrush(Color.DarkRed)
                g.FillEllipse(b, bossRect)
            End Using
            ' boss health bar (top of screen)
            Dim hpPct As Single = boss.HP / 500.0F ' assume boss max HP 500 (set on spawn)
            ' The bar spans x 200 to 600, centred in the 800-wide client area.
            g.FillRectangle(Brushes.DarkRed, 200, 20, 400, 12)
            g.FillRectangle(Brushes.Red, 200, 20, 400 * hpPct, 12)
        End If

        ' Draw boss bullets
        For Each bb In bossBullets
            g.FillEllipse(Brushes.Orange, bb.Rect)
        Next

        ' Simple HUD
        Using f As New Font("Consolas", 12, FontStyle.Bold)
            g.DrawString($"Score: {score}", f, Brushes.White, 8, 8)
            g.DrawString($"Lives: {playerLives}", f, Brushes.White, 8, 28)
        End Using
    End Sub

    Private Sub DrawZones(g As Graphics)
        ' Very simple scrolling bands in the background
        Dim w = Me.ClientSize.Width
        Dim h = Me.ClientSize.Height

        For i = 0 To zones.Count - 1
            ' Offset advances on every paint, not every game tick, so the scroll rate follows how
            ' often the form repaints.
            zones(i).Offset += 2 ' scroll speed
            If zones(i).Offset >= 160 Then zones(i).Offset = 0

            ' draw alternating blocks slightly offset to create parallax illusion
            Dim blockW = 80
            Dim scrollOffset = zones(i).Offset
            Using b1 As New SolidBrush(Color.FromArgb(40, zones(i).ColorA)), b2 As New SolidBrush(Color.FromArgb(30, zones(i).ColorB))
                For x = -160 To w Step 160
                    g.FillRectangle(b1, New Rectangle(x + scrollOffset, 0, blockW, h))
                    g.FillRectangle(b2, New Rectangle(x + scrollOffset + blockW, 0, blockW, h))
                Next
            End Using
        Next
    End Sub

    ' Draw player as simple triangle pointing right
    Private Sub DrawPlayer(g As Graphics)
        Dim centerX = playerPos.X + playerSize.Width / 2
        Dim centerY = playerPos.Y + playerSize.Height / 2
        ' The nose reaches 18 pixels right of centre, past the 30x20 box used for collisions, so
        ' the drawn ship and its hit box differ.
        Dim p1 As New PointF(centerX + 18, centerY) ' nose
        Dim p2 As New PointF(centerX - 8, centerY - 10)
        Dim p3 As New PointF(centerX - 8, centerY + 10)
        Using b As New SolidBrush(Color.LightBlue)
            g.FillPolygon(b, New PointF() {p1, p2, p3})
        End Using
    End Sub

    Private Sub CreateExplosion(center As PointF, Optional count As Integer = 20)
        Dim ex As New Explosion With {.Particles = New List(Of ExplosionParticle)}
        For i = 1 To count
            Dim angle As Double = rand.NextDouble() * Math.PI * 2
            Dim speed As Double = 1 + rand.NextDouble() * 4
            Dim vx As Double = Math.Cos(angle) * speed
            Dim vy As Double = Math.Sin(angle) * speed
            ' Life counts ticks, from 20 to 39.
            ex.Particles.Add(New ExplosionParticle With {
            .Pos = center,
            .Vel = New PointF(CSng(vx), CSng(vy)),
            .Life = 20 + rand.Next(20),
            .Color = Color.FromArgb(255, rand.Next(180, 255), rand.Next(80), 0)
        })
        Next
        explosions.Add(ex)
    End Sub

    Private Sub UpdateExplosions()
        For Each ex In explosions
            For Each p In ex.Particles
                If p.Life > 0 Then
                    p.Pos = New PointF(p.Pos.X + p.Vel.X, p.Pos.Y + p.Vel.Y)
                    ' slight drag
                    p.Vel = New PointF(p.Vel.X * 0.95F, p.Vel.Y * 0.95F)
                    p.Life -= 1
                End If
            Next
            ' remove dead explosion if all particles expired
            If ex.Particles.TrueForAll(Function(pp) pp.Life <= 0) Then
                ' TrueForAll returns True on an empty list, so an explosion created with count 0
                ' is dropped on the next tick.
                ex.Alive = False
            End If
        Next
        explosions.RemoveAll(Function(e) Not e.Alive)
    End Sub

    Private Sub SpawnBoss()
        ' Spawn boss at right edge roughly centered
        Dim x As Single = Me.ClientSize.Width + 150
        Dim y As Single = Me.ClientSize.Height / 2
        boss = New Enemy(New PointF(x, y), New PointF(0, -1.5F))
        boss.HP = 500
    End Sub

    Private Sub UpdateBoss()
        If boss Is Nothing OrElse Not boss.Alive Then Return

        ' Move toward center-ish, then hover (simple behavior)
        If boss.Pos.X > Me.ClientSize.Width - 200 Then
            ' The boss slides in at 2 pixels per tick from X 950 until X is no more than
            ' ClientSize.Width - 200 (600). Only then does it move by Vel and fire.
            boss.Pos = New PointF(boss.Pos.X - 2, boss.Pos.Y)
        Else
            boss.Pos = New PointF(boss.Pos.X + boss.Vel.X, boss.Pos.Y + boss.Vel.Y)
            ' gentle vertical oscillation
            If boss.Pos.Y < 50 OrElse boss.Pos.Y > Me.ClientSize.Height - 50 Then boss.Vel = New PointF(boss.Vel.X, -boss.Vel.Y)

            ' Fire occasional bullets toward player
            If rand.Next(40) = 0 Then
                ' rand.Next(40) = 0 is a 1 in 40 chance per tick, about one shot every 0.8 s at 20
                ' ms ticks. The aim point is playerPos, the ship's top-left corner, not its
                ' centre.
                Dim dx = playerPos.X - boss.Pos.X
                Dim dy = playerPos.Y - boss.Pos.Y
                Dim mag = Math.Sqrt(dx * dx + dy * dy)
                Dim dir = New PointF(dx / CSng(mag), dy / CSng(mag))
                bossBullets.Add(New Bullet(boss.Pos, dir))
            End If
        End If
    End Sub

    Private Sub UpdateBossBullets()
        For Each b In bossBullets
            If Not b.Alive Then Continue For
            ' Boss bullets move 6 pixels per tick against 10 for player bullets, with a 10x10 box
            ' instead of 6x6.
            b.Pos = New PointF(b.Pos.X + b.Dir.X * 6, b.Pos.Y + b.Dir.Y * 6) ' boss bullets slower/bigger
            b.Rect = New RectangleF(b.Pos.X - 5, b.Pos.Y - 5, 10, 10)
            If b.Pos.X < -20 OrElse b.Pos.X > Me.ClientSize.Width + 20 OrElse b.Pos.Y < -20 OrElse b.Pos.Y > Me.ClientSize.Height + 20 Then
                b.Alive = False
            End If
        Next
        bossBullets.RemoveAll(Function(bb) Not bb.Alive)
    End Sub

    ' Entry point if needed (Application will normally use Form1 when running as Startup Form)
    <STAThread>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New Form1())
    End Sub

    ' --- Auxiliary classes defined here for simplicity ---
    Private Class Bullet
        Public Property Pos As PointF
        Public Property Dir As PointF
        Public Property Alive As Boolean = True
        Public Property Rect As RectangleF

        Public Sub New(p As PointF, d As PointF)
            Pos = p
            Dir = d
        End Sub
    End Class

    Private Class Enemy
        Public Property Pos As PointF
        Public Property Vel As PointF
        Public Property HP As Integer = 1
        Public Property Alive As Boolean = True

        Public Sub New(p As PointF, v As PointF)
            Pos = p
            Vel = v
        End Sub
    End Class

    Private Class ZoneSegment
        Public Property Offset As Integer
        Public Property ColorA As Color
        Public Property ColorB As Color

        Public Sub New(off As Integer, ca As Color, cb As Color)
            Offset = off
            ColorA = ca
            ColorB = cb
        End Sub
    End Class

    Private Class ExplosionParticle
        Public Property Pos As PointF
        Public Property Vel As PointF
        Public Property Life As Integer
        Public Property Color As Color
    End Class

    Private Class Explosion
        Public Property Particles As List(Of ExplosionParticle)
        Public Property Alive As Boolean = True
    End Class
End Class

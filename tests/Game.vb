' Drives Form1 as the game builds it: its private fields and handlers are reached by reflection.
Friend Module Game
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly

    ' A new game whose timers are stopped, so that a test ticks it itself.
    Function NewGame() As Form1
        Dim f As New Form1()
        Field(f, "gameTimer").Stop()
        Field(f, "spawnTimer").Stop()
        Return f
    End Function

    Function Field(f As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, Members).GetValue(f)
    End Function

    Sub SetField(f As Form1, name As String, value As Object)
        GetType(Form1).GetField(name, Members).SetValue(f, value)
    End Sub

    Function Run(f As Form1, name As String, ParamArray args() As Object) As Object
        Return GetType(Form1).GetMethod(name, Members).Invoke(f, args)
    End Function

    Sub Press(f As Form1, key As Keys)
        Run(f, "OnKeyDown", f, New KeyEventArgs(key))
    End Sub

    Sub Release(f As Form1, key As Keys)
        Run(f, "OnKeyUp", f, New KeyEventArgs(key))
    End Sub

    Sub Tick(f As Form1, Optional times As Integer = 1)
        For i = 1 To times
            Run(f, "GameTick", f, EventArgs.Empty)
        Next
    End Sub

    ' An enemy from the game's own spawner, moved into place and held still.
    Function PlaceEnemy(f As Form1, x As Single, y As Single, Optional hp As Integer = 1) As Object
        Run(f, "SpawnEnemy")
        Dim en = Field(f, "enemies")(Field(f, "enemies").Count - 1)
        en.Pos = New PointF(x, y)
        en.Vel = New PointF(0, 0)
        en.HP = hp
        Return en
    End Function

    ' Paints the form into a bitmap through its own OnPaint.
    Function Paint(f As Form1) As Bitmap
        Dim shot As New Bitmap(f.ClientSize.Width, f.ClientSize.Height)
        Using g = Graphics.FromImage(shot)
            Run(f, "OnPaint", New PaintEventArgs(g, f.ClientRectangle))
        End Using
        Return shot
    End Function
End Module

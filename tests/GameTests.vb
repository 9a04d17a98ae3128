' Windows Forms under Mono wants one thread.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One short test a job of the game, each in a temporary working directory.</summary>
Public Class GameTests
    Implements IDisposable

    ''' <summary>
    ''' Read while field initializers run, before the constructor body changes directory, so Dispose
    ''' can return the process to where it started.
    ''' </summary>
    Private ReadOnly startDir As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' Each test instance gets its own random folder, so the relative highscore.txt one test writes
    ''' is never seen by another.
    ''' </summary>
    Private ReadOnly workDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The form is built before the directory switch, and the tests rely on the high score being
    ''' read only when Show raises Load, by which time workDir is current.
    ''' </summary>
    Private ReadOnly game As New PlayForm()

    Public Sub New()
        Directory.CreateDirectory(workDir)
        Directory.SetCurrentDirectory(workDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The directory is restored before the recursive Delete, so the process no longer sits
        ' inside the folder being removed.
        game.Dispose()
        Directory.SetCurrentDirectory(startDir)
        Directory.Delete(workDir, True)
    End Sub

    ''' <summary>
    ''' A new array on each call lets tests compare pieces by reference with Assert.Same.
    ''' </summary>
    Private Shared Function OPiece() As Integer(,)
        Return New Integer(,) {{1, 1}, {1, 1}}
    End Function

    ' An O piece resting on the floor locks, and the next O spawns onto a cell in row 0.
    Private Sub EndGame()
        ' The next O spawns at column (10 - 2) \ 2 = 4, so a gray cell at (4, 0) is enough to
        ' block it; an O at row 18 fills rows 18 and 19 and cannot fall further.
        game.Grid(4, 0) = Color.Gray
        game.SetField("nextPiece", OPiece())
        game.Place(OPiece(), 0, 18)
        game.Tick()
    End Sub

    <Fact>
    Public Sub StartSpawnsAPieceAndTheTimerDropsIt()
        game.Show()
        Dim piece As Integer(,) = game.Field("currentPiece")
        Assert.Equal(-1, game.Field("pieceY"))
        ' Centres the piece across ten columns by its width: a width-3 piece gives (10 - 3) \ 2 =
        ' 3.
        Assert.Equal((10 - piece.GetLength(1)) \ 2, game.Field("pieceX"))
        Dim timer As Timer = game.Field("gameTimer")
        Assert.True(timer.Enabled)
        Assert.Equal(400, timer.Interval)
        ' Calls the game loop directly instead of waiting 400 ms for the timer.
        game.Tick()
        Assert.Equal(0, game.Field("pieceY"))
    End Sub

    <Fact>
    Public Sub ArrowsMoveOneCellAndStopAtWallsAndLockedCells()
        game.Show()
        game.Place(OPiece(), 0, 5)
        game.Press(Keys.Left)
        Assert.Equal(0, game.Field("pieceX"))
        game.Press(Keys.Right)
        Assert.Equal(1, game.Field("pieceX"))
        game.Press(Keys.Down)
        Assert.Equal(6, game.Field("pieceY"))
        ' The O at column 1, row 6 covers columns 1 and 2, so a locked cell at column 3 in row 6
        ' blocks the move right.
        game.Grid(3, 6) = Color.Gray
        game.Press(Keys.Right)
        Assert.Equal(1, game.Field("pieceX"))
    End Sub

    <Fact>
    Public Sub UpRotatesClockwiseAndShiftsOffTheWall()
        game.Show()
        ' Place sets the position unchecked, so this width-3 piece starts overhanging the right
        ' wall at columns 8 to 10.
        game.Place(New Integer(,) {{0, 1, 0}, {1, 1, 1}}, 8, 5)
        game.Press(Keys.Up)
        Assert.Equal(New Integer(,) {{1, 0}, {1, 1}, {1, 0}}, game.Field("currentPiece"))
        Assert.Equal(8, game.Field("pieceX"))
        game.Press(Keys.Up)
        Dim turned As Integer(,) = game.Field("currentPiece")
        Assert.Equal(2, turned.GetLength(0))
        Assert.Equal(New Integer(,) {{1, 1, 1}, {0, 1, 0}}, turned)
        ' Turning back to width 3 at column 8 would need column 10, so the piece is moved left to
        ' 7.
        Assert.Equal(7, game.Field("pieceX"))
    End Sub

    <Fact>
    Public Sub SpaceDropsToTheFloorForTwoPointsARow()
        game.Show()
        game.Place(OPiece(), 0, 0)
        game.Press(Keys.Space)
        ' Eighteen rows dropped at two points each gives 36.
        Assert.Equal(18, game.Field("pieceY"))
        Assert.Equal(36, game.Field("score"))
    End Sub

    <Fact>
    Public Sub CHoldsThePieceOncePerPiece()
        game.Show()
        Dim held = OPiece()
        game.Place(held, 0, 5)
        game.Press(Keys.C)
        Assert.Same(held, game.Field("holdPiece"))
        Dim current = game.Field("currentPiece")
        Assert.NotSame(held, current)
        game.Press(Keys.C)
        ' A second C with the same current piece leaves both the hold slot and the current piece
        ' untouched.
        Assert.Same(held, game.Field("holdPiece"))
        Assert.Same(current, game.Field("currentPiece"))
    End Sub

    <Fact>
    Public Sub PPausesAndResumes()
        game.Show()
        Dim timer As Timer = game.Field("gameTimer")
        game.Press(Keys.P)
        Assert.False(timer.Enabled)
        game.Press(Keys.P)
        Assert.True(timer.Enabled)
    End Sub

    <Fact>
    Public Sub LockingClearsFullRowsAndScores()
        game.Show()
        ' Rotated into its resting place: two rows, a first combo and the rotation bonus.
        For x = 2 To 9
            game.Grid(x, 18) = Color.Gray
            game.Grid(x, 19) = Color.Gray
        Next
        game.Grid(5, 17) = Color.Blue
        game.Place(OPiece(), 0, 18)
        game.Press(Keys.Up)
        game.Tick()
        ' 100 + 100 + 50 + 800 = 1050; the Up press counts as a rotation even though an O looks
        ' the same after it.
        Assert.Equal(100 + 100 + 50 + 400 * 2, game.Field("score"))
        ' Rows above the cleared pair fall by two, taking the blue cell from row 17 to row 19.
        Assert.Equal(Color.Blue, game.Grid(5, 19))
        Assert.Equal(Color.Empty, game.Grid(5, 17))

        ' Moved after the rotation: one row, no bonus, a second combo, and a level at 500.
        Array.Clear(game.Grid, 0, game.Grid.Length)
        For x = 2 To 9
            game.Grid(x, 19) = Color.Gray
        Next
        game.SetField("score", 400)
        ' Up then Down leaves a move as the last action, so no rotation bonus is expected.
        game.Place(OPiece(), 0, 17)
        game.Press(Keys.Up)
        game.Press(Keys.Down)
        game.Tick()
        Assert.Equal(400 + 100 + 2 * 50, game.Field("score"))
        Assert.Equal(2, game.Field("level"))
        ' Reaching level 2 cuts the interval from 400 to 360.
        Assert.Equal(360, CType(game.Field("gameTimer"), Timer).Interval)
        ' The O's lower half drops from row 18 into row 19, while the gray cell at column 2 is
        ' cleared away.
        Assert.NotEqual(Color.Empty, game.Grid(0, 19))
        Assert.Equal(Color.Empty, game.Grid(2, 19))

        ' A lock that clears nothing ends the combo.
        game.Place(OPiece(), 4, 18)
        game.Tick()
        Assert.Equal(0, game.Field("combo"))
        Assert.Equal(600, game.Field("score"))
    End Sub

    <Fact>
    Public Sub ASpawnCollisionEndsTheGame()
        game.Show()
        EndGame()
        Assert.True(game.Field("gameOver"))
        Assert.False(CType(game.Field("gameTimer"), Timer).Enabled)
        game.Press(Keys.Right)
        ' Input is ignored after game over, so the piece keeps its spawn column.
        Assert.Equal(4, game.Field("pieceX"))
    End Sub

    <Fact>
    Public Sub GameOverButtonsRestartAndQuit()
        game.Show()
        game.SetField("score", 700)
        game.SetField("holdPiece", OPiece())
        EndGame()
        game.PaintBoard()
        ' A click away from the centre buttons leaves the game over screen up.
        game.ClickAt(10, 10)
        Assert.True(game.Field("gameOver"))
        game.ClickAt(game.Width \ 2, game.Height \ 2 + 20)
        Assert.False(game.Field("gameOver"))
        Assert.Equal(0, game.Field("score"))
        Assert.Equal(1, game.Field("level"))
        Assert.Equal(0, game.Field("combo"))
        Assert.Null(game.Field("holdPiece"))
        Assert.All(game.Grid.Cast(Of Color)(), Sub(c) Assert.Equal(Color.Empty, c))
        ' Restarting saves the beaten score of 700 to the working directory.
        Assert.Equal("700", File.ReadAllText("highscore.txt"))

        EndGame()
        game.PaintBoard()
        game.ClickAt(game.Width \ 2, game.Height \ 2 + 80)
        Assert.True(game.IsDisposed)
    End Sub

    <Fact>
    Public Sub HighScoreIsReadAtLoadAndWrittenWhenBeaten()
        File.WriteAllText("highscore.txt", "50")
        game.Show()
        Assert.Equal(50, game.Field("highscore"))
        game.SetField("score", 40)
        ' Closing with 40, below the stored 50, leaves the file as it was.
        game.Close()
        Assert.Equal("50", File.ReadAllText("highscore.txt"))

        Using beaten As New PlayForm()
            beaten.Show()
            beaten.SetField("score", 60)
            beaten.Close()
        End Using
        Assert.Equal("60", File.ReadAllText("highscore.txt"))
    End Sub

    <Fact>
    Public Sub PaintDrawsALockedCellInItsColour()
        game.Show()
        game.Grid(2, 5) = Color.Blue
        Using board = game.PaintBoard()
            ' Cells are 28 pixels, so (66, 150) lies 10 pixels inside cell (2, 5) of a board drawn
            ' from the form's origin.
            Assert.Equal(Color.Blue.ToArgb(), board.GetPixel(2 * 28 + 10, 5 * 28 + 10).ToArgb())
        End Using
    End Sub
End Class

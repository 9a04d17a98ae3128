' Runs a falling-block puzzle game inside one form. A timer tick drops the active piece one row;
' when it cannot move, it is written into the colour grid, full rows are removed and scored, and
' the next piece spawns. Key handlers move, rotate, hard-drop and hold the piece, and each change
' ends in Invalidate so OnPaint redraws the background, ghost, grid, piece, preview and score. The
' grid is indexed (column, row) while shapes are indexed (row, column), and Color.Empty marks a
' free cell. A collision at spawn stops the timer and sets gameOver, after which only clicks on
' the drawn buttons act.
Imports System.IO
Imports System.Media
Public Class Form1
    Private Const gridW As Integer = 10
    Private Const gridH As Integer = 20
    Private Const blockSize As Integer = 28
    ''' <summary>
    ''' Indexed grid(column, row). Collision, ClearLines and OnPaint treat Color.Empty as a free
    ''' cell, and Array.Clear in RestartGame resets every cell to that value.
    ''' </summary>
    Private grid(gridW - 1, gridH - 1) As Color
    Private rand As New Random()
    Private gameTimer As New Timer()
    Private zoom As Single = 1
    Private zoomTarget As Single = 1.0
    ''' <summary>
    ''' Shape matrix indexed (row, column), with 1 for a filled square; pieceX and pieceY are the
    ''' grid cell of its top-left corner, and pieceY may be negative.
    ''' </summary>
    Private currentPiece(,) As Integer
    Private pieceX As Integer, pieceY As Integer
    ''' <summary>
    ''' The same array objects are handed to currentPiece, nextPiece and holdPiece; RotatePiece
    ''' builds a new array, so these templates are never altered.
    ''' </summary>
    Private pieces As New List(Of Integer(,)) From {
        New Integer(,) {{1, 1, 1, 1}},           ' I
        New Integer(,) {{1, 1}, {1, 1}},         ' O
        New Integer(,) {{0, 1, 0}, {1, 1, 1}},   ' T
        New Integer(,) {{1, 0, 0}, {1, 1, 1}},   ' J
        New Integer(,) {{0, 0, 1}, {1, 1, 1}},   ' L
        New Integer(,) {{0, 1, 1}, {1, 1, 0}},   ' S
        New Integer(,) {{1, 1, 0}, {0, 1, 1}}    ' Z
    }
    Private score As Integer = 0
    Private level As Integer = 1
    Private nextPiece(,) As Integer
    Private holdPiece(,) As Integer
    Private holdUsed As Boolean = False
    Private combo As Integer = 0
    Private pieceColor As Color = Color.Red
    Private paused As Boolean = False
    ''' <summary>
    ''' Set by RotatePiece and cleared by any successful move, including gravity, so ClearLines sees
    ''' it only when a rotation came after the last move before locking.
    ''' </summary>
    Private lastRotation As Boolean = False
    ''' <summary>
    ''' Holds a shuffled copy of all seven shapes, but SpawnPiece draws from it only while nextPiece
    ''' is Nothing, which is the first spawn.
    ''' </summary>
    Private bag As New Queue(Of Integer(,))
    Private highscore As Integer = 0
    Private fractalMode As Boolean = False
    Private time As Single = 0
    Private gameOver As Boolean = False
    Private restartRect As Rectangle
    Private quitRect As Rectangle
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Width = 480
        Me.Height = 640
        Me.DoubleBuffered = True

        Me.Text = "Fractal Tetris"
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.CenterToScreen()

        ' Must run before the timer starts so that currentPiece and nextPiece exist when OnPaint
        ' and GameLoop first read them.
        SpawnPiece()
        If File.Exists("highscore.txt") Then
            ' Integer.Parse throws if the file holds anything but an integer, so a damaged file
            ' stops loading here.
            highscore = Integer.Parse(File.ReadAllText("highscore.txt"))
        End If

        ' 400 ms per gravity step at level 1; ClearLines shortens it by 40 ms per level, down to
        ' 100 ms.
        gameTimer.Interval = 400
        AddHandler gameTimer.Tick, AddressOf GameLoop
        gameTimer.Start()

    End Sub


    Public Sub SpawnPiece()
        ' rand.Next(5) returns 0 to 4, so about one piece in five is drawn with subdivided blocks.
        fractalMode = rand.Next(5) = 0

        Dim colors() As Color = {Color.DarkCyan, Color.YellowGreen, Color.Purple, Color.Blue, Color.Orange, Color.Green, Color.Red}
        pieceColor = colors(rand.Next(colors.Length))
        If nextPiece Is Nothing Then
            If bag.Count = 0 Then FillBag()
            nextPiece = bag.Dequeue()
        End If
        currentPiece = nextPiece
        ' After the first piece, each preview is picked uniformly from the seven shapes.
        nextPiece = pieces(rand.Next(pieces.Count))
        pieceX = (gridW - currentPiece.GetLength(1)) \ 2
        ' Starting one row above the board is allowed because Collision checks occupancy only for
        ' rows at zero or below.
        pieceY = -1
        ' A spawn that already overlaps means the stack has reached the top, so the game ends at
        ' once.
        If Collision(pieceX, pieceY, currentPiece) Then
            gameTimer.Stop()
            gameOver = True
            Me.Invalidate()
        End If
    End Sub

    Public Sub GameLoop(sender As Object, e As EventArgs)
        time += 0.05F
        ' Eases 10% of the remaining gap to zoomTarget each tick. A clear's target of 1.4 holds for
        ' one tick, then the zoom eases back to 1.0.
        zoom += (zoomTarget - zoom) * 0.1F
        zoomTarget = 1.0

        ' The merge must come before ClearLines so that the locked piece's rows count, and the
        ' spawn after it so that the new piece is tested against the cleared grid.
        If Not MovePiece(0, 1) Then
            MergePiece()
            ClearLines()
            SpawnPiece()
        End If
        Me.Invalidate()
    End Sub
    Public Function MovePiece(dx As Integer, dy As Integer) As Boolean
        ' Only a move that happens clears the flag.
        If Not Collision(pieceX + dx, pieceY + dy, currentPiece) Then
            lastRotation = False ' reset rotation flag
            pieceX += dx
            pieceY += dy
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns True when any filled square of the shape at (px, py) lies past the side walls, below
    ''' the floor, or on an occupied cell. For example, the O piece at px = 9 gives gx = 10, which
    ''' is at least gridW, so it collides.
    ''' </summary>
    Public Function Collision(px As Integer, py As Integer, piece(,) As Integer) As Boolean
        For y As Integer = 0 To piece.GetLength(0) - 1
            For x As Integer = 0 To piece.GetLength(1) - 1
                If piece(y, x) = 1 Then
                    Dim gx As Integer = px + x
                    Dim gy As Integer = py + y
                    If gx < 0 Or gx >= gridW Or gy >= gridH Then Return True
                    ' Squares with gy < 0 are above the board and count as open, which lets pieces
                    ' spawn and rotate partly off the top.
                    If gy >= 0 AndAlso grid(gx, gy) <> Color.Empty Then Return True
                End If
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' Copies the piece's colour into the grid; squares still above row 0 are discarded. Clearing
    ''' holdUsed lets the next piece be held once.
    ''' </summary>
    Public Sub MergePiece()
        For y = 0 To currentPiece.GetLength(0) - 1
            For x = 0 To currentPiece.GetLength(1) - 1
                If currentPiece(y, x) = 1 Then
                    Dim gx = pieceX + x
                    Dim gy = pieceY + y
                    If gy >= 0 Then
                        grid(gx, gy) = pieceColor
                    End If
                End If
            Next
        Next
        holdUsed = False
    End Sub
    Public Sub ClearLines()
        Dim cleared As Integer = 0
        ' Scans from the bottom row up, so rows that shift down are checked again by the same
        ' pass.
        For y As Integer = gridH - 1 To 0 Step -1
            Dim full As Boolean = True
            For x As Integer = 0 To gridW - 1
                If grid(x, y) = Color.Empty Then
                    full = False
                End If
            Next
            If full Then
                cleared += 1

                zoomTarget = 1.4

                ' Each full row plays eleven notes; Console.Beep is synchronous, so each tone
                ' holds the UI thread for its 100 ms duration.
                PlayFractalNote()
                For fx = 0 To 9
                    PlayFractalNote()
                Next

                ' Moves each row above the cleared one down by one, overwriting the full row.
                For i As Integer = y To 1 Step -1
                    For x As Integer = 0 To gridW - 1
                        grid(x, i) = grid(x, i - 1)
                    Next
                Next
                ' The Next statement then subtracts 1, so the same index is tested again, now
                ' holding the row that was above it; without this, the upper of two adjacent full
                ' rows would be skipped.
                y += 1 ' Check the same row again

                score += 100
                ' The level rises only when the score lands exactly on a multiple of 500 right
                ' after this +100, for example 400 to 500. Interval: 400, 360, 320 and so on,
                ' never below 100.
                If score Mod 500 = 0 Then
                    level += 1
                    gameTimer.Interval = Math.Max(100, gameTimer.Interval - 40)
                End If
            End If
        Next
        ' Handle combos and bonuses
        If cleared > 0 Then
            ' combo counts consecutive locks that cleared at least one row; the second clear in a
            ' row adds 2 * 50 = 100.
            combo += 1
            score += combo * 50
        Else
            combo = 0
        End If

        ' Bonus when the last move was a rotation
        If lastRotation AndAlso cleared > 0 Then
            ' Example: two rows cleared right after a rotation score 200 for the rows, plus the
            ' combo bonus, plus 800.
            score += 400 * cleared
        End If
    End Sub
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics

        ' The scale applies to everything drawn afterwards, including the game-over overlay and
        ' buttons.
        g.ScaleTransform(zoom, zoom)

        ' Walks down from the piece's row until the next row would collide, leaving ghostY at the
        ' row where a hard drop would land.
        Dim ghostY = pieceY
        While Not Collision(pieceX, ghostY + 1, currentPiece)

            ghostY += 1
        End While

        ' Tiles the area in 20-pixel squares, using gridH as both step and alpha. sin of the wave
        ' keeps shade between 1 and 255, and the alpha of 20 keeps the tiles faint.
        For x As Integer = 0 To Me.Width Step gridH
            For y As Integer = 0 To Me.Height Step gridH
                Dim wave = Math.Sin((x + time * 50) * 0.02) + Math.Cos((y + time * 50) * 0.02)
                Dim shade As Integer = CInt(128 + 127 * Math.Sin(wave))

                Using bgBrush As New SolidBrush(Color.FromArgb(gridH, shade, shade, 255))
                    g.FillRectangle(bgBrush, x, y, gridH, gridH)
                End Using
            Next
        Next

        ' Draw ghost piece (semi-transparent)
        For y = 0 To currentPiece.GetLength(0) - 1
            For x = 0 To currentPiece.GetLength(1) - 1
                If currentPiece(y, x) = 1 Then
                    Using ghostBrush As New SolidBrush(Color.FromArgb(80, Color.Red))
                        g.FillRectangle(ghostBrush, (pieceX + x) * blockSize, (ghostY + y) * blockSize, blockSize - 1, blockSize - 1)
                    End Using
                End If
            Next
        Next

        For px = 0 To gridW - 1
            For py = 0 To gridH - 1
                If grid(px, py) <> Color.Empty Then
                    Using b As New SolidBrush(grid(px, py))
                        g.FillRectangle(b, px * blockSize, py * blockSize, blockSize - 1, blockSize - 1)
                    End Using
                End If
            Next
        Next

        For y = 0 To currentPiece.GetLength(0) - 1
            For x = 0 To currentPiece.GetLength(1) - 1
                If currentPiece(y, x) = 1 Then
                    ' With depth 2, DrawBlock fills the 27-pixel square and then four 13-pixel
                    ' quarters in the same colour; with depth 1 it fills the square alone.
                    DrawBlock(g, (pieceX + x) * blockSize, (pieceY + y) * blockSize, blockSize - 1, If(fractalMode, 2, 1))
                End If
            Next
        Next


        ' The preview sits at fixed pixels just right of the 10 * 28 = 280-pixel board.
        Dim nextX As Integer = 290
        Dim nextY As Integer = 50
        For y = 0 To nextPiece.GetLength(0) - 1
            For x = 0 To nextPiece.GetLength(1) - 1
                If nextPiece(y, x) = 1 Then
                    g.FillRectangle(Brushes.Green, nextX + x * blockSize, nextY + y * blockSize, blockSize - 2, blockSize - 2)
                End If
            Next
        Next

        Dim labelFont As New Font("Arial", 12)
        If holdPiece IsNot Nothing Then
            Dim holdX As Integer = 290
            Dim holdY As Integer = 200
            g.DrawString("HOLD", labelFont, Brushes.DarkSlateGray, holdX, holdY - 30)
            For y = 0 To holdPiece.GetLength(0) - 1
                For x = 0 To holdPiece.GetLength(1) - 1
                    If holdPiece(y, x) = 1 Then
                        g.FillRectangle(Brushes.Gray, holdX + x * blockSize, holdY + y * blockSize, blockSize - 2, blockSize - 2)
                    End If
                Next
            Next
        End If

        g.DrawString("NEXT", labelFont, Brushes.DarkSlateGray, nextX, 20)

        g.DrawString("Score: " & score, labelFont, Brushes.Black, 10, 10)
        g.DrawString("Level: " & level, labelFont, Brushes.Black, 10, 30)
        g.DrawString("Combo: " & combo, labelFont, Brushes.Black, 10, 50)
        labelFont.Dispose()

        If gameOver Then
            Using overlay As New SolidBrush(Color.FromArgb(180, Color.Black))
                g.FillRectangle(overlay, 0, 0, Me.Width, Me.Height)
            End Using

            Dim centerX As Integer = Me.Width \ 2
            Dim centerY As Integer = Me.Height \ 2
            Dim titleFont As New Font("Arial", 24, FontStyle.Bold)
            Dim scoreFont As New Font("Arial", 14)

            Dim gameOverText As String = "GAME OVER"
            Dim gameOverSize = g.MeasureString(gameOverText, titleFont)
            g.DrawString(gameOverText, titleFont, Brushes.White, centerX - gameOverSize.Width / 2, centerY - 100)

            Dim finalScoreText As String = "Score: " & score
            Dim finalScoreSize = g.MeasureString(finalScoreText, scoreFont)
            g.DrawString(finalScoreText, scoreFont, Brushes.White, centerX - finalScoreSize.Width / 2, centerY - 50)

            ' The button rectangles are set only while painting, so MouseDown hit-tests against
            ' whatever the last game-over paint produced.
            restartRect = New Rectangle(centerX - 80, centerY, 160, 40)
            g.FillRectangle(Brushes.Green, restartRect)
            g.DrawString("RESTART", scoreFont, Brushes.Black, restartRect.X + gridH, restartRect.Y + gridW)

            quitRect = New Rectangle(centerX - 80, centerY + 60, 160, 40)
            g.FillRectangle(Brushes.Red, quitRect)
            g.DrawString("QUIT", scoreFont, Brushes.White, quitRect.X + 45, quitRect.Y + gridW)
            titleFont.Dispose()
            scoreFont.Dispose()
        End If


    End Sub
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If gameOver Then Return

        Select Case e.KeyCode
            Case Keys.Left : MovePiece(-1, 0)
            Case Keys.Right : MovePiece(1, 0)
            Case Keys.Down : MovePiece(0, 1)
            Case Keys.Up : RotatePiece()
            Case Keys.Space
                Dim dropDistance = 0
                ' A hard drop moves the piece until it is blocked but does not lock it; the lock
                ' happens on the next timer tick. Each row fallen earns 2 points.
                While MovePiece(0, 1)
                    dropDistance += 1
                End While
                score += dropDistance * 2
            Case Keys.C
                HoldCurrentPiece()
            Case Keys.P
                paused = Not paused
                If paused Then gameTimer.Stop() Else gameTimer.Start()
            Case Keys.PageUp
            Case Keys.PageDown
            Case Keys.End
            Case Keys.Home

        End Select
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Rotates clockwise: cell (y, x) moves to (x, h - 1 - y), so the top row becomes the right
    ''' column and a 2x3 T becomes 3x2. It tries the spot in place, then one column left, then one
    ''' right; if all three collide, the shape stays as it was, but lastRotation is still set.
    ''' </summary>
    Public Sub RotatePiece()
        lastRotation = True ' mark as rotation
        Dim h = currentPiece.GetLength(0)
        Dim w = currentPiece.GetLength(1)
        Dim rotated(w - 1, h - 1) As Integer

        For y = 0 To h - 1
            For x = 0 To w - 1
                rotated(x, h - y - 1) = currentPiece(y, x)
            Next
        Next

        If Not Collision(pieceX, pieceY, rotated) Then
            currentPiece = rotated
        ElseIf Not Collision(pieceX - 1, pieceY, rotated) Then
            pieceX -= 1
            currentPiece = rotated
        ElseIf Not Collision(pieceX + 1, pieceY, rotated) Then
            pieceX += 1
            currentPiece = rotated
        End If
    End Sub
    Public Sub PlayFractalNote()
        ' Case 0 plays the system beep; the other cases play fixed tones for 100 ms.
        Select Case rand.Next(5)
            Case 0 : My.Computer.Audio.PlaySystemSound(SystemSounds.Beep)
            Case 1 : Console.Beep(440, 100) ' A
            Case 2 : Console.Beep(523, 100) ' C
            Case 3 : Console.Beep(659, 100) ' E
            Case 4 : Console.Beep(784, 100) ' G
        End Select
    End Sub
    ''' <summary>
    ''' Allowed once per locked piece. The first hold stores the piece and spawns the next one;
    ''' later holds swap with the stored shape, which restarts centred at the top and can end the
    ''' game if blocked.
    ''' </summary>
    Public Sub HoldCurrentPiece()
        If holdUsed Then Exit Sub
        Dim temp = holdPiece
        holdPiece = currentPiece
        If temp Is Nothing Then
            SpawnPiece()
        Else
            currentPiece = temp
            pieceX = (gridW - currentPiece.GetLength(1)) \ 2
            pieceY = -1
            If Collision(pieceX, pieceY, currentPiece) Then
                gameTimer.Stop()
                gameOver = True
                Me.Invalidate()
            End If
        End If
        holdUsed = True
    End Sub

    Public Sub FillBag()
        ' Shuffles by sorting on a random key per element, then queues all seven shapes.
        Dim shuffled = pieces.OrderBy(Function() rand.Next()).ToList()
        For Each p In shuffled
            bag.Enqueue(p)
        Next
    End Sub


    ''' <summary>
    ''' Compares against the value loaded at start or updated by RestartGame, writing the file only
    ''' for a new best.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If score > highscore Then
            File.WriteAllText("highscore.txt", score.ToString())
        End If
    End Sub
    ''' <summary>
    ''' Recursion stops at depth 0. Each level halves size with integer division, so 27 becomes 13,
    ''' and the quarters tile from the block's top-left corner.
    ''' </summary>
    Public Sub DrawBlock(g As Graphics, x As Integer, y As Integer, size As Integer, depth As Integer)

        If depth <= 0 Then Return
        Using b As New SolidBrush(pieceColor)
            g.FillRectangle(b, x, y, size, size)
        End Using


        If fractalMode = True Then
            Dim half = size \ 2
            DrawBlock(g, x, y, half, depth - 1)
            DrawBlock(g, x + half, y, half, depth - 1)
            DrawBlock(g, x, y + half, half, depth - 1)
            DrawBlock(g, x + half, y + half, half, depth - 1)
        End If

    End Sub
    ''' <summary>
    ''' Clicks are handled only on the game-over screen; during play the mouse does nothing.
    ''' </summary>
    Private Sub Form1_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If gameOver Then
            If restartRect.Contains(e.Location) Then
                RestartGame()
            ElseIf quitRect.Contains(e.Location) Then
                Me.Close()
            End If
            Return
        End If
    End Sub
    ''' <summary>
    ''' nextPiece is not reset, so the first piece after a restart is the preview shown when the
    ''' last game ended.
    ''' </summary>
    Public Sub RestartGame()
        If score > highscore Then
            highscore = score
            File.WriteAllText("highscore.txt", score.ToString())
        End If
        Array.Clear(grid, 0, grid.Length)
        score = 0
        level = 1
        combo = 0
        gameOver = False
        holdPiece = Nothing
        holdUsed = False
        gameTimer.Interval = 400
        SpawnPiece()
        gameTimer.Start()
    End Sub


End Class

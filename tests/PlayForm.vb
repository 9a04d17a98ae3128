''' <summary>
''' Form1 as the program shows it, with the key, mouse and paint calls a player's input raises, and
''' its private state read and set by reflection.
''' </summary>
Public Class PlayForm
    Inherits Form1

    Public Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me)
    End Function

    Public Sub SetField(name As String, value As Object)
        GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Me, value)
    End Sub

    Public ReadOnly Property Grid As Color(,)
        Get
            Return CType(Field("grid"), Color(,))
        End Get
    End Property

    Public Sub Place(piece(,) As Integer, x As Integer, y As Integer)
        SetField("currentPiece", piece)
        SetField("pieceX", x)
        SetField("pieceY", y)
    End Sub

    Public Sub Press(key As Keys)
        OnKeyDown(New KeyEventArgs(key))
    End Sub

    Public Sub ClickAt(x As Integer, y As Integer)
        OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Public Sub Tick()
        GameLoop(Me, EventArgs.Empty)
    End Sub

    Public Function PaintBoard() As Bitmap
        Dim bmp As New Bitmap(Width, Height)
        Using g = Graphics.FromImage(bmp)
            OnPaint(New PaintEventArgs(g, New Rectangle(0, 0, Width, Height)))
        End Using
        Return bmp
    End Function
End Class

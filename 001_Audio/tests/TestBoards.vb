<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Boards for the tests: no two cells in a row or column, next to each other or one apart, share
''' a colour, so no line or hint move lies on the board until a test paints one.
''' </summary>
Module TestBoards

    Public Const LineColor As Integer = 8

    Function NewBoard() As Board.MatchBoard
        Audio.SoundPlayer.Initialize()
        Dim game As New Board.MatchBoard
        game.TileValues = New Integer() {0, 1, 2, 3, 4, 5, 6}
        game.LowThreshold = 1000
        game.MidThreshold = 2000
        game.HighThreshold = 3000
        game.Canvas = Graphics.FromImage(New Bitmap(1, 1))
        Repaint(game)
        Return game
    End Function

    Sub Repaint(ByVal game As Board.MatchBoard)
        For Each gem As Grid.Cell In game.GetAllCells()
            gem.Kind = CellKinds.CellKind.Empty
            gem.Power = 0
            gem.Color = (gem.X + 3 * gem.Y) Mod 7
            gem.IsFlagged = True
        Next
    End Sub

    ' Gives the cells at (x, y), (x + dx, y + dy), ... the line colour.
    Function PaintLine(ByVal game As Board.MatchBoard, ByVal x As Integer, ByVal y As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal count As Integer) As List(Of Grid.Cell)
        Dim line As New List(Of Grid.Cell)
        For i As Integer = 0 To count - 1
            line.Add(game.Cells(x + i * dx, y + i * dy))
            line(i).Color = LineColor
        Next
        Return line
    End Function

    Function MakeStopper(ByVal gem As Grid.Cell, ByVal power As Integer) As Grid.Cell
        gem.Kind = CellKinds.CellKind.Stopper
        gem.Power = power
        Return gem
    End Function

End Module

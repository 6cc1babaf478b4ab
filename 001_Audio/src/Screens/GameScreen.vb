Namespace Screens
''' <summary>
''' Shows the high-score table until it is clicked, then the board. A timer plays out, one step a
''' tick, what the board starts.
''' </summary>
Friend Class GameScreen
    Inherits Form

    Public Game As New Board.MatchBoard
    Public WithEvents ScoreList As New Global.Controls.RowListControl
    Public WithEvents StepTimer As New Timer
    ' One colour per gem Color, 0 to 10.
    Public TileColors() As Color = {Color.Red, Color.Orange, Color.Yellow, Color.LimeGreen, Color.DeepSkyBlue, Color.MediumPurple, _
        Color.HotPink, Color.Sienna, Color.Silver, Color.Gold, Color.Teal}

    Public Sub New()
        ClientSize = New Size(Geometry2.Layout.ScreenWidth, Geometry2.Layout.ScreenHeight)
        BackColor = Color.Black
        DoubleBuffered = True
        Game.TileValues = New Integer() {0, 1, 2, 3, 4, 5, 6}
        Game.LowThreshold = 50
        Game.MidThreshold = 150
        Game.HighThreshold = 500
        Game.Canvas = CreateGraphics()
        Game.FillBoard()
        Me.Controls.Add(ScoreList)
        StepTimer.Interval = 100
        StepTimer.Enabled = True
    End Sub

    Private Sub ScoreList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ScoreList.Click
        ScoreList.Visible = False
        Invalidate()
    End Sub

    Private Sub StepTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles StepTimer.Tick
        StepBoard()
    End Sub

    ''' <summary>
    ''' Plays out one step of the first active effect, or clears a line when none is active.
    ''' </summary>
    Public Sub StepBoard()
        If Game.Swap.IsActive Then
            Game.Swap.From.SwapWith(Game.Swap.To)
            ' A swap that makes no line is taken back.
            If Game.Swap.IsReverse AndAlso Not Game.HasPossibleMatch() Then
                Game.Swap.From.SwapWith(Game.Swap.To)
            End If
            Game.Swap.IsActive = False
        ElseIf Game.Removal.IsActive Then
            For Each gem As Grid.Cell In Game.Removal.Cells
                gem.IsFlagged = False
            Next
            Game.MarkSpecialTile(Game.Removal.Cells)
            Refill()
            Game.Removal.IsActive = False
        ElseIf Game.Clearing.IsActive Then
            ' ExplodeArea has already unflagged the blasted cells.
            Refill()
            Game.Clearing.IsActive = False
        ElseIf Game.Spreading.IsActive Then
            Dim spread As New List(Of Grid.Cell)(Game.Spreading.Visited)
            spread.Add(Game.Spreading.Outlines(0).Start)
            Game.Spreading.IsActive = False
            Game.StartRemoval(spread, False, True, 0)
        ElseIf Game.IsBusy() Then
            ' Bomb, Converting, Freezing and Countdown have no play-out, so they just end.
            Game.Bomb.IsActive = False
            Game.Converting.IsActive = False
            Game.Freezing.IsActive = False
            Game.Countdown.IsActive = False
        Else
            Game.TryClearMatch()
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' In each column, from the bottom up, an unflagged cell takes the contents of the nearest
    ''' flagged cell above it; cells left at the top become new plain gems.
    ''' </summary>
    Public Sub Refill()
        For x As Integer = 0 To 7
            For y As Integer = 7 To 0 Step -1
                Dim gem As Grid.Cell = Game.Cells(x, y)
                If Not gem.IsFlagged Then
                    Dim above As Integer = y - 1
                    Do While above >= 0 AndAlso Not Game.Cells(x, above).IsFlagged
                        above -= 1
                    Loop
                    If above >= 0 Then
                        gem.SwapWith(Game.Cells(x, above))
                    Else
                        gem.Kind = CellKinds.CellKind.Empty
                        gem.Power = 0
                        gem.Color = Game.RandomTileValue
                        gem.Ratio = 1.0
                        gem.IsFlagged = True
                    End If
                End If
            Next
        Next
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If Game.IsBusy() OrElse e.X < Geometry2.Layout.BoardLeft OrElse e.Y < Geometry2.Layout.BoardTop Then
            Return
        End If
        Dim x As Integer = (e.X - Geometry2.Layout.BoardLeft) \ Geometry2.Layout.CellSize
        Dim y As Integer = (e.Y - Geometry2.Layout.BoardTop) \ Geometry2.Layout.CellSize
        If x <= 7 AndAlso y <= 7 Then
            Game.ClearFloatingTexts()
            Game.OnCellSelected(Game.Cells(x, y))
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim size As Integer = Geometry2.Layout.CellSize
        Dim bombPen As New Pen(Color.White, 5), selectedPen As New Pen(Color.White, 3)
        For Each gem As Grid.Cell In Game.GetAllCells()
            Dim bounds As New Rectangle(gem.ScreenX + gem.OffsetX, gem.ScreenY + gem.OffsetY, size, size)
            Dim fill As New SolidBrush(TileColors(gem.Color))
            e.Graphics.FillRectangle(fill, Rectangle.Inflate(bounds, -2, -2))
            If gem.Kind = CellKinds.CellKind.Bomb Then
                ' A Bomb wears a thick white frame.
                e.Graphics.DrawRectangle(bombPen, Rectangle.Inflate(bounds, -6, -6))
            ElseIf gem.Kind = CellKinds.CellKind.Stopper Then
                ' A stopper is black, with its Power in its colour.
                e.Graphics.FillRectangle(Brushes.Black, Rectangle.Inflate(bounds, -6, -6))
                e.Graphics.DrawString(CStr(gem.Power), Game.Fonts(0), fill, bounds.X + size \ 3, bounds.Y + size \ 4)
            End If
            If gem Is Game.SelectedCell Then
                e.Graphics.DrawRectangle(selectedPen, bounds)
            End If
            fill.Dispose()
        Next
        bombPen.Dispose()
        selectedPen.Dispose()
        For Each label As Effects.Style In Game.FloatingTexts
            e.Graphics.DrawString(label.Text, Game.Fonts(0), label.Fill, label.X, label.Y)
        Next
        e.Graphics.DrawString(ImageHelpers.ImageLoader.FormatWithSeparators(Game.TotalScore), Game.Fonts(0), Brushes.White, _
            Geometry2.Layout.BoardLeft, Geometry2.Layout.CellSize)
    End Sub

End Class
End Namespace

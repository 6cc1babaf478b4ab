Imports Board
Imports CellKinds
Imports Spans

Public Class BoardTests

    <Fact>
    Public Sub NewBoardHasNoLineAndAtLeastFiveMoves()
        ' NewBoard hands back a board already repainted to the line-free pattern; FillBoard then
        ' refills it with its own colours.
        Dim game As MatchBoard = NewBoard()
        game.FillBoard()
        Assert.False(game.HasPossibleMatch())
        Assert.True(game.GetCellsToClear().Count >= 5)
    End Sub

    <Fact>
    Public Sub FindMatchLinesJoinsRunsAndStoppers()
        Dim game As MatchBoard = NewBoard()
        Dim run As List(Of Grid.Cell) = PaintLine(game, 1, 2, 1, 0, 5)
        ' The first argument is the shortest line that counts; the run (1,2)..(5,2) is reported as
        ' one list, in order.
        Dim lines As List(Of List(Of Grid.Cell)) = game.FindMatchLines(3, New Span(0, 7), New Span(0, 7), True, True, -1)
        Assert.Equal(run, Assert.Single(lines))
        ' With the fifth argument False, the same run is no longer reported.
        Assert.Empty(game.FindMatchLines(3, New Span(0, 7), New Span(0, 7), True, False, -1))

        ' A Power 1 stopper joins the run; any other Power breaks it.
        MakeStopper(run(2), 1).Color = 0
        Assert.Equal(run, Assert.Single(game.FindMatchLines(3, New Span(0, 7), New Span(0, 7), True, True, -1)))
        ' With Power 0 at (3,2), the run splits into (1,2),(2,2) and (4,2),(5,2), two cells each,
        ' below the minimum of 3.
        run(2).Power = 0
        Assert.Empty(game.FindMatchLines(3, New Span(0, 7), New Span(0, 7), True, True, -1))

        ' A step of 2 pairs cells with one cell between them.
        Repaint(game)
        PaintLine(game, 2, 5, 2, 0, 2)
        ' The step-2 span makes (2,5) and (4,5) count as neighbours, even though (3,5) keeps its
        ' own colour, (3 + 15) Mod 7 = 4.
        Dim pair As List(Of Grid.Cell) = Assert.Single(game.FindMatchLines(2, New Span(0, 7), New Span(0, 7, 2), True, True, -1))
        Assert.Same(game.Cells(2, 5), pair(0))
        Assert.Same(game.Cells(4, 5), pair(1))
    End Sub

    <Fact>
    Public Sub HintMovesFillGapsAndUseStoppers()
        Dim game As MatchBoard = NewBoard()
        PaintLine(game, 2, 5, 2, 0, 2)
        game.Cells(3, 4).Color = LineColor
        ' The only move is (3,4) down into (3,5), filling the gap between (2,5) and (4,5); the
        ' board's pattern offers no other.
        Dim move As Geometry.Segment = Assert.Single(game.GetHintMoves())
        Assert.Equal(New Point(3, 4), move.Start)
        Assert.Equal(New Point(3, 5), move.End)

        ' A Power 0 stopper in a corner can move two ways; Powers 2 to 5 are moves on their own.
        Repaint(game)
        MakeStopper(game.Cells(0, 0), 0)
        For power As Integer = 2 To 5
            MakeStopper(game.Cells(7, power), power)
        Next
        Dim moves As List(Of Geometry.Segment) = game.GetHintMoves()
        ' The corner stopper has two moves, right and down, and each of the four Power 2 to 5
        ' stoppers has one, so 2 + 4 = 6.
        Assert.Equal(6, moves.Count)
        Assert.Contains(moves, Function(m) m.Start = New Point(0, 0) AndAlso m.End = New Point(1, 0))
        Assert.Contains(moves, Function(m) m.Start = New Point(0, 0) AndAlso m.End = New Point(0, 1))
        For power As Integer = 2 To 5
            Dim own As New Point(7, power)
            ' A move on its own has the same cell as Start and End.
            Assert.Contains(moves, Function(m) m.Start = own AndAlso m.End = own)
        Next
    End Sub

    <Fact>
    Public Sub CellSelectionSelectsSwapsAndStartsEffects()
        Dim game As MatchBoard = NewBoard()
        game.OnCellSelected(game.Cells(2, 2))
        Assert.Same(game.Cells(2, 2), game.SelectedCell)
        ' Selecting the selected cell again clears the selection.
        game.OnCellSelected(game.Cells(2, 2))
        Assert.Null(game.SelectedCell)

        game.OnCellSelected(game.Cells(2, 2))
        game.OnCellSelected(game.Cells(3, 2))
        Assert.True(game.Swap.IsActive)
        ' The swap's From is the cell picked second and its To is the cell picked first.
        Assert.Same(game.Cells(3, 2), game.Swap.From)
        Assert.Same(game.Cells(2, 2), game.Swap.To)
        Assert.Null(game.SelectedCell)

        game.OnCellSelected(game.Cells(2, 2))
        ' A second pick that is not next to the first replaces the selection and starts no swap.
        game.OnCellSelected(game.Cells(5, 5))
        Assert.Same(game.Cells(5, 5), game.SelectedCell)

        game.OnCellSelected(MakeStopper(game.Cells(0, 1), 2))
        game.OnCellSelected(MakeStopper(game.Cells(0, 2), 3))
        game.OnCellSelected(MakeStopper(game.Cells(0, 3), 4))
        game.OnCellSelected(MakeStopper(game.Cells(0, 4), 5))
        ' Each stopper of Power 2 to 5 acts as soon as it is picked, without staying selected; the
        ' asserts tie only the bomb to the Power 2 cell and the countdown to the Power 4 cell.
        Assert.True(game.Bomb.IsActive AndAlso game.Converting.IsActive AndAlso game.Countdown.IsActive AndAlso game.Freezing.IsActive)
        Assert.Same(game.Cells(0, 1), game.Bomb.Center)
        Assert.Same(game.Cells(0, 3), game.Countdown.Target)
        Assert.Equal(CellKind.Empty, game.Cells(0, 2).Kind)
        Assert.Null(game.SelectedCell)

        ' A Power 0 stopper, then a gem: the spread takes every plain gem of that gem's colour.
        Dim detonator As Grid.Cell = MakeStopper(game.Cells(6, 6), 0)
        game.OnCellSelected(detonator)
        game.OnCellSelected(game.Cells(6, 7))
        ' The colour of (6,7) is (6 + 21) Mod 7 = 6 under Repaint's formula.
        Dim colour As Integer = game.Cells(6, 7).Color
        Assert.True(game.Spreading.IsActive)
        Assert.Same(detonator, game.Spreading.Outlines(0).Start)
        ' Visited must match the board's plain gems of that colour in exactly the order
        ' GetAllCells gives them.
        Assert.Equal(game.GetAllCells().FindAll(Function(c) c.Color = colour AndAlso c.Kind = CellKind.Empty), game.Spreading.Visited)
    End Sub

    <Fact>
    Public Sub ClearingScoresCombosFivesAndThresholds()
        Dim game As MatchBoard = NewBoard()
        ' The thresholds are lowered from the test board's 1000 and 2000 so a few small clears
        ' cross them.
        game.LowThreshold = 5
        game.MidThreshold = 10
        Dim line As List(Of Grid.Cell) = PaintLine(game, 1, 2, 1, 0, 3)
        Assert.True(game.TryClearMatch())
        Assert.Equal(game.GetLinePoints(LineColor, 3), game.TotalScore)
        ' The first clear of a turn raises ComboLevel from 0 to 1.
        Assert.Equal(1, game.ComboLevel)
        Assert.True(game.Removal.IsActive)
        Assert.Equal(line, game.Removal.Cells)
        ' The points, then the Low threshold's message.
        Assert.Equal(2, game.FloatingTexts.Count)
        ' FloatingTexts(0) is the points; FloatingTexts(1) is the message, drawn in Khaki for the
        ' Low threshold.
        Assert.Equal(Color.Khaki, CType(game.FloatingTexts(1).Fill, SolidBrush).Color)

        ' The next clear of the turn scores a third more, and passes the Mid threshold.
        Repaint(game)
        PaintLine(game, 4, 3, 0, 1, 3)
        game.ClearFloatingTexts()
        Assert.True(game.TryClearMatch())
        ' The turn has scored 7 and then 9, a third more; 16 is past the Mid threshold of 10,
        ' whose message is LightCoral.
        Assert.Equal(7 + 9, game.TurnScore)
        Assert.Equal(Color.LightCoral, CType(game.FloatingTexts(1).Fill, SolidBrush).Color)

        ' A line of five shows one more text; a board with no line clears nothing.
        Repaint(game)
        game.ClearFloatingTexts()
        ' ComboLevel is reset so the five is scored as the first clear of a turn.
        game.ComboLevel = 0
        game.ClearMatch(PaintLine(game, 0, 0, 1, 0, 5))
        Assert.Equal(2, game.FloatingTexts.Count)
        Repaint(game)
        ' Repaint leaves no line, so TryClearMatch reports False.
        Assert.False(game.TryClearMatch())
    End Sub

    <Fact>
    Public Sub LineWithBombBlastsTheBombsNeighbourhoods()
        Dim game As MatchBoard = NewBoard()
        ' The row (2,3),(3,3),(4,3) has a bomb in its middle.
        Dim line As List(Of Grid.Cell) = PaintLine(game, 2, 3, 1, 0, 3)
        line(1).Kind = CellKind.Bomb
        ' A chain of bombs: (5,4) lies in the blast around the line and reaches (6,5).
        game.Cells(5, 4).Kind = CellKind.Bomb
        game.Cells(6, 5).Kind = CellKind.Bomb
        Assert.True(game.TryClearMatch())

        Dim area As List(Of Grid.Cell) = game.Clearing.Affected
        Assert.True(game.Clearing.IsActive)
        ' A clear with a blast runs the Clearing effect, and Removal stays idle.
        Assert.False(game.Removal.IsActive)
        Assert.Contains(game.Cells(6, 4), area)
        Assert.Contains(game.Cells(5, 5), area)
        ' These three cells are reached only through the chained bombs, not the blast around the
        ' line itself.
        Assert.Contains(game.Cells(6, 5), area)
        ' Every affected cell, the bombs included, ends unflagged and plain.
        Assert.True(area.TrueForAll(Function(c) Not c.IsFlagged AndAlso c.Kind = CellKind.Empty))
        Dim bonus As Integer = game.GetLinePoints(LineColor, 3)
        For Each gem As Grid.Cell In area
            If Not line.Contains(gem) Then bonus += game.GetCellScore(gem)
        Next
        ' Total = 7 + CInt((line points + each blasted cell's score outside the line) * 1.1); CInt
        ' rounds to the nearest whole number, so 29.7 becomes 30.
        Assert.Equal(7 + CInt(bonus * 1.1), game.TotalScore)
    End Sub

    <Fact>
    Public Sub SpecialTilesComeFromLinesOfFourAndFive()
        Dim game As MatchBoard = NewBoard()
        Dim three As List(Of Grid.Cell) = PaintLine(game, 0, 0, 1, 0, 3)
        game.MarkSpecialTile(three)
        ' A line of three makes no special tile and keeps its cells as they are.
        Assert.True(three.TrueForAll(Function(c) c.Kind = CellKind.Empty AndAlso c.Color = LineColor))

        Dim kinds As New List(Of CellKind)
        Dim powers As New List(Of Integer)
        ' The special tile is picked at random, so 100 tries are run to see every outcome.
        For i As Integer = 1 To 100
            ' A four of colour 0, one of the board's own colours, so a Bomb must be given another.
            Repaint(game)
            Dim four As List(Of Grid.Cell) = PaintLine(game, 0, 0, 1, 0, 4)
            four.ForEach(Sub(c) c.Color = 0)
            game.MarkSpecialTile(four)
            Dim special As Grid.Cell = Assert.Single(four.FindAll(Function(c) c.Kind <> CellKind.Empty))
            kinds.Add(special.Kind)
            ' A four yields either a Stopper or a tile whose colour has been changed away from 0.
            Assert.True(special.Kind = CellKind.Stopper OrElse special.Color <> 0)

            Repaint(game)
            Dim five As List(Of Grid.Cell) = PaintLine(game, 0, 0, 0, 1, 5)
            game.MarkSpecialTile(five)
            special = Assert.Single(five.FindAll(Function(c) c.Kind <> CellKind.Empty))
            Assert.Equal(CellKind.Stopper, special.Kind)
            Assert.InRange(special.Power, 0, 5)
            powers.Add(special.Power)
        Next
        Assert.Contains(CellKind.Bomb, kinds)
        Assert.Contains(CellKind.Stopper, kinds)
        ' Over the 100 fives, each Power from 0 to 5 must turn up.
        Assert.Equal(6, powers.Distinct().Count())
    End Sub

End Class

''' <summary>
''' Drives a GameScreen's board by hand, with SoundPlayer.Initialize called before each screen is
''' built. Each test repaints the board to the line-free pattern, selects two neighbouring cells,
''' then calls StepBoard once per animation step before checking the cells, the score and that the
''' board is idle.
''' </summary>
Public Class GameScreenTests

    <Fact>
    Public Sub SwapThatMakesALineIsClearedScoredAndRefilled()
        Audio.SoundPlayer.Initialize()
        Using screen As New Screens.GameScreen
            Dim game As Board.MatchBoard = screen.Game
            Repaint(game)
            ' The cells (1,2) and (2,2) get the line colour, and (3,3) gets it too, so swapping
            ' (3,3) up into (3,2) completes a row of three.
            PaintLine(game, 1, 2, 1, 0, 2)
            game.Cells(3, 3).Color = LineColor
            ' A Power 4 stopper sits right above the line, at (1,1); its colour is saved to check
            ' that it falls with its contents.
            Dim above As Grid.Cell = MakeStopper(game.Cells(1, 1), 4)
            Dim aboveCost As Integer = above.Color
            game.OnCellSelected(game.Cells(3, 3))
            game.OnCellSelected(game.Cells(3, 2))
            ' The swap, the clear, then the removal and refill.
            For tick As Integer = 1 To 3
                screen.StepBoard()
            Next
            Assert.Equal(game.GetLinePoints(LineColor, 3), game.TotalScore)
            ' The stopper above the line fell into it with its contents.
            Assert.Equal(aboveCost, game.Cells(1, 2).Color)
            Assert.Equal(4, game.Cells(1, 2).Power)
            ' The stopper's old cell object ends up Empty, so the fall moves contents between
            ' cells and does not move the cell objects.
            Assert.Equal(CellKinds.CellKind.Empty, above.Kind)
            Assert.True(game.GetAllCells().TrueForAll(Function(c) c.IsFlagged))
            Assert.False(game.IsBusy())
        End Using
    End Sub

    <Fact>
    Public Sub SwapThatMakesNoLineIsTakenBack()
        Audio.SoundPlayer.Initialize()
        Using screen As New Screens.GameScreen
            Dim game As Board.MatchBoard = screen.Game
            Repaint(game)
            game.OnCellSelected(game.Cells(0, 0))
            game.OnCellSelected(game.Cells(1, 0))
            screen.StepBoard()
            ' From Repaint's colour formula, (0,0) starts with colour 0 and (1,0) with colour 1,
            ' so one StepBoard has already reversed the swap.
            Assert.Equal(0, game.Cells(0, 0).Color)
            Assert.Equal(1, game.Cells(1, 0).Color)
            Assert.False(game.IsBusy())
        End Using
    End Sub

End Class

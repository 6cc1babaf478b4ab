' Keeps an 8×8 match-three board: it fills the grid, turns clicks into swaps or special-tile
' effects, finds runs of equal colour, scores clears and lists hint moves. FindMatchLines is the
' core scanner. FindMatchLine, HasPossibleMatch, FillBoard, TryClearMatch and GetHintMoves all
' call it with different spans, scan directions and minimum lengths. A click enters through
' OnCellSelected, which starts one of nine nested state objects by setting its fields and
' IsActive. This class never advances those states, and IsBusy reports whether any is still
' active. A clear runs TryClearMatch, then ClearMatch, then either StartRemoval or ExplodeArea,
' and AddScore applies the combo factor and the threshold cues along the way.
Imports Audio
Imports CellKinds
Imports Counters
Imports Effects
Imports Geometry
Imports Grid
Imports Spans
Imports StringDecoding

Namespace Board
    Friend Class MatchBoard
#Region "Constants"
        ''' <summary>
        ''' This is the shortest run that counts as a match. It is also the lower clamp in
        ''' GetLinePoints, and MarkSpecialTile leaves any line this long or shorter unchanged.
        ''' </summary>
        Public Const MinMatch As Integer = 3
        ''' <summary>
        ''' Must stay outside the 0..10 colour range used as Color, so it never equals a real gem and
        ''' never reaches GetLinePoints.
        ''' </summary>
        Public Const WildcardValue As Integer = 100

#End Region
#Region "Member Variables"
        ''' <summary>
        ''' The grid is indexed (x, y) with x as the column, and each bound is inclusive, so there
        ''' are 64 cells. ResetBoard keeps each cell's X and Y equal to its indices, and
        ''' GetHintMoves and IsMatchingCell depend on that.
        ''' </summary>
        Public Cells(7, 7) As Cell
        ''' <summary>
        ''' This second 8×8 set of Cell objects gets the same positions as Cells from ResetBoard,
        ''' plus zero offsets, a Ratio of 1 and a cleared flag. Nothing in this class assigns it
        ''' colours.
        ''' </summary>
        Public InitialCells(7, 7) As Cell
        ''' <summary>
        ''' OnCellSelected sets this to the first cell of a possible swap and sets it back to
        ''' Nothing when a second click completes, cancels or toggles the selection.
        ''' </summary>
        Public SelectedCell As Cell
        ''' <summary>
        ''' These seven entries are the colour pool that RandomTileValue draws from. Every value
        ''' must be a valid row of GetLinePoints' table, 0 to 10. MarkSpecialTile's re-roll loop
        ''' also needs at least two different values in the pool.
        ''' </summary>
        Public TileValues(6) As Integer
        ''' <summary>
        ''' ShowFloatingText appends a Style here for each message, and ClearFloatingTexts empties
        ''' the list.
        ''' </summary>
        Public FloatingTexts As New List(Of Style)
        ''' <summary>
        ''' TryClearMatch raises this by one after each successful clear, and AddScore scales points
        ''' by 1 + ComboLevel / 3. Every click and every ResetBoard set it back to zero.
        ''' </summary>
        Public ComboLevel As Integer ' Multiplier
        ''' <summary>
        ''' TurnScore restarts at zero on each click, while TotalScore only ever grows in this
        ''' class. AddScore adds the same scaled points to both.
        ''' </summary>
        Public TurnScore As Integer
        Public TotalScore As Integer
        Public MoveCount As Integer
        ''' <summary>
        ''' AddScore compares these against TurnScore only. It tests High first, then Mid, then Low,
        ''' and reacts only to a threshold that the last addition crossed.
        ''' </summary>
        Public LowThreshold As Integer
        Public MidThreshold As Integer
        Public HighThreshold As Integer
        ''' <summary>
        ''' This is used only to measure text in ShowFloatingText, so it must be assigned before any
        ''' scoring or floating text happens.
        ''' </summary>
        Public Canvas As Graphics
        ''' <summary>
        ''' The constructor fills this with five bold fonts from 12 pt down to 8 pt. Index 0, the 12
        ''' pt font, is the one used for measuring.
        ''' </summary>
        Public Fonts As New List(Of Font)
        ''' <summary>
        ''' All random choices in the class use Rng.Next Mod n. Next never returns a negative
        ''' number, so each result lies in 0 to n − 1.
        ''' </summary>
        Public Rng As New Random()
        Public Phase As Integer = 0
        ''' <summary>
        ''' White is the default fill for floating text. Khaki, coral and green mark the Low, Mid
        ''' and High threshold cues in AddScore.
        ''' </summary>
        Private WhiteBrush As Brush = New SolidBrush(Color.White)
        Private KhakiBrush As Brush = New SolidBrush(Color.Khaki)
        Private CoralBrush As Brush = New SolidBrush(Color.LightCoral)
        Private GreenBrush As Brush = New SolidBrush(Color.LightGreen)
        Private BlackBrush As Brush = New SolidBrush(Color.Black)
#End Region
#Region "Child Classes"
        ''' <summary>
        ''' These nine effect states are what IsBusy checks and what ResetBoard deactivates. The
        ''' Start methods below each fill one of them.
        ''' </summary>
        Public Removal As New RemovalState           ' Necklace
        Public Swap As New SwapState           ' Slam
        Public Highlight As New HighlightState           ' Blast
        Public Clearing As New ClearState           ' Burst
        Public Spreading As New SpreadState           ' Solar Flair
        Public Bomb As New BombState           ' Rainbow
        ''' <summary>
        ''' Besides its frame counters, Converting holds the three ring lists of cells built once in
        ''' the constructor.
        ''' </summary>
        Public Converting As New ConvertState           ' Rock drop
        Public Freezing As New FreezeState           ' Ride in
        Public Countdown As New CountdownState           ' Steal

#End Region
#Region "Constructor"
        ''' <summary>
        ''' The constructor must create every Cell before ResetBoard runs, because ResetBoard only
        ''' assigns fields on existing objects. The ring lists hold references to those same Cell
        ''' objects, so later resets and fills change what the rings see.
        ''' </summary>
        Public Sub New()

            Dim textFont As Font
            ' Five fonts are created with sizes 12, 11, 10, 9 and 8, all bold, using the same
            ' decoded face name.
            For i As Integer = 0 To 4
                textFont = New Font(StringDecoder.DecodeBase64Unicode("VABhAGgAbwBtAGEA"), 12 - i, FontStyle.Bold)
                Me.Fonts.Add(textFont)
            Next

            For y As Integer = 0 To 7
                For x As Integer = 0 To 7
                    Me.Cells(x, y) = New Cell
                    Me.InitialCells(x, y) = New Cell
                Next
            Next

            ' This sets each cell's X, Y and screen position and clears all effect states. It does
            ' not assign colours, which FillBoard does.
            Me.ResetBoard()

            ' Each ring r is the border of the square from (r, r) with side 8 − 2r, and each of
            ' its four sides adds side − 1 cells. That gives 28, 20 and 12 cells. Ring 0 runs
            ' (0,1) to (0,7) down the left, (1,7) to (7,7) along the bottom, (7,6) up to (7,0) on
            ' the right, and (6,0) back to (0,0) along the top. Every border cell appears exactly
            ' once, in anticlockwise order.
            For ring As Integer = 0 To 2
                Me.Converting.Edges(ring) = New List(Of Cell)
                Dim sizeX As Integer = 8 - ring * 2
                Dim sizeY As Integer = 8 - ring * 2
                ' We are going around each ring, starting at its top left corner
                ' Down the left side
                For i As Integer = 1 To sizeY - 1
                    Me.Converting.Edges(ring).Add(Me.Cells(ring, ring + i))
                Next
                ' Along the bottom
                For i As Integer = 1 To sizeX - 1
                    Me.Converting.Edges(ring).Add(Me.Cells(ring + i, ring + sizeY - 1))
                Next
                ' Up the right side
                For i As Integer = 1 To sizeY - 1
                    ' For i = 1 the row is ring + sizeY − 2, one above the bottom-right corner
                    ' already added. For i = sizeY − 1 it reaches ring, the top-right corner.
                    Me.Converting.Edges(ring).Add(Me.Cells(ring + sizeX - 1, ring + sizeY - (i - 1) - 2))
                Next
                ' Back along the top
                For i As Integer = 1 To sizeX - 1
                    ' The column goes from ring + sizeX − 2 down to ring, so the last cell is the
                    ' top-left corner. The left side skipped that corner at its start, so it is
                    ' not repeated.
                    Me.Converting.Edges(ring).Add(Me.Cells(ring + sizeX - i - 1, ring))
                Next
            Next


        End Sub

#End Region
#Region "Setup tasks"
        ''' <summary>
        ''' Clears every effect so IsBusy returns False, but leaves Color and Kind for FillBoard to
        ''' set. TotalScore is kept.
        ''' </summary>
        Public Sub ResetBoard()
            Me.Removal.IsActive = False
            Me.Swap.IsActive = False
            Me.Highlight.IsActive = False
            Me.Clearing.IsActive = False
            Me.Spreading.IsActive = False
            Me.Bomb.IsActive = False
            Me.Converting.IsActive = False
            Me.Freezing.IsActive = False
            Me.Countdown.IsActive = False

            ' Clearing SelectedCell means the first click after a reset always starts a new
            ' selection and never completes a swap with a stale cell.
            Me.MoveCount = 0
            Me.ComboLevel = 0
            Me.TurnScore = 0
            Me.SelectedCell = Nothing


            ' Only the indices and screen positions of Cells are set here. FillBoard sets their
            ' offsets, Ratio, flag, Kind and Color.
            For y As Integer = 0 To 7

                For x As Integer = 0 To 7
                    Me.Cells(x, y).X = x
                    Me.Cells(x, y).Y = y
                    ' Column 3 sits at BoardLeft + 3·CellSize.
                    Me.Cells(x, y).ScreenX = Geometry2.Layout.BoardLeft + x * Geometry2.Layout.CellSize
                    Me.Cells(x, y).ScreenY = Geometry2.Layout.BoardTop + y * Geometry2.Layout.CellSize
                Next
            Next

            ' InitialCells gets the same screen layout as Cells, plus neutral offsets, a Ratio of
            ' 1 and a cleared flag.
            For y As Integer = 0 To 7
                For x As Integer = 0 To 7
                    ' Gems
                    Me.InitialCells(x, y).X = x
                    Me.InitialCells(x, y).Y = y
                    Me.InitialCells(x, y).ScreenX = Geometry2.Layout.BoardLeft + x * Geometry2.Layout.CellSize
                    Me.InitialCells(x, y).ScreenY = Geometry2.Layout.BoardTop + y * Geometry2.Layout.CellSize
                    Me.InitialCells(x, y).OffsetX = 0
                    Me.InitialCells(x, y).OffsetY = 0
                    Me.InitialCells(x, y).Ratio = 1.0
                    Me.InitialCells(x, y).IsFlagged = False
                Next
            Next
        End Sub

        ''' <summary>
        ''' This returns True while at least one of the nine effect states has IsActive set.
        ''' </summary>
        Public Function IsBusy() As Boolean
            If (Me.Removal.IsActive OrElse Me.Swap.IsActive OrElse Me.Highlight.IsActive OrElse Me.Clearing.IsActive OrElse _
                Me.Spreading.IsActive OrElse Me.Bomb.IsActive OrElse Me.Converting.IsActive OrElse Me.Freezing.IsActive OrElse _
                    Me.Countdown.IsActive) Then

                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Despite its name, this reports whether a row or column already holds a run of MinMatch
        ''' or more cells, not whether a swap could make one. A run of five or more is also found at
        ''' length three, so the descending loop changes only which call finds it first, never the
        ''' result.
        ''' </summary>
        Public Function HasPossibleMatch() As Boolean
            Dim lineLength As Integer
            Dim found As List(Of Cell)

            For lineLength = 5 To MinMatch Step -1
                ' Rows are scanned first (searchWithinRow True), then columns. Both use the full
                ' 0..7 range and restart the run at each new row or column.
                found = Me.FindMatchLine(lineLength, New Span(0, 7), New Span(0, 7), True, True)
                If (found.Count > 0) Then
                    Return True
                End If
                found = Me.FindMatchLine(lineLength, New Span(0, 7), New Span(0, 7), True, False)
                If (found.Count > 0) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' This fills the board with random colours and re-rolls until no run of MinMatch or more
        ''' exists. The whole fill is repeated while GetCellsToClear returns fewer than five
        ''' distinct cells, so a new board always starts with no ready-made match and at least five
        ''' cells that begin a hint move.
        ''' </summary>
        Public Sub FillBoard()
            Dim x As Integer
            Dim y As Integer
            Dim lineLength As Integer
            Dim found As List(Of Cell)
            Dim i As Integer

            Do

                For y = 0 To 7
                    For x = 0 To 7
                        ' Empty also clears any special tiles left from a previous board.
                        Me.Cells(x, y).Kind = CellKind.Empty
                        Me.Cells(x, y).Color = Me.RandomTileValue
                        Me.Cells(x, y).OffsetX = 0
                        Me.Cells(x, y).OffsetY = 0
                        ' Every freshly filled cell is flagged, while ResetBoard and ExplodeArea
                        ' clear the flag.
                        Me.Cells(x, y).IsFlagged = True
                        Me.Cells(x, y).Ratio = 1.0
                    Next
                Next

                found = New List(Of Cell)
                ' This inner loop removes ready-made runs. It finds one run, re-rolls every cell
                ' in it, and then restarts the search from length 5, because new colours can form
                ' new runs elsewhere.
                Do
                    For lineLength = 5 To MinMatch Step -1
                        found = Me.FindMatchLine(lineLength, New Span(0, 7), New Span(0, 7), True, True)
                        If (found.Count > 0) Then

                            ' The whole run is re-rolled, not one cell. That can leave the same
                            ' colour by chance, in which case a later pass catches it again.
                            For i = 0 To found.Count - 1
                                found(i).Color = Me.RandomTileValue
                            Next
                            Continue Do
                        End If
                        found = Me.FindMatchLine(lineLength, New Span(0, 7), New Span(0, 7), True, False)
                        If (found.Count > 0) Then

                            For i = 0 To found.Count - 1
                                found(i).Color = Me.RandomTileValue
                            Next
                            Continue Do
                        End If
                    Next

                    ' This is reached only after a full pass over lengths 5 to 3 in both
                    ' directions finds nothing.
                    Exit Do
                Loop
                ' This counts distinct hint start cells, so three hint moves that start from the
                ' same cell count as one.
                found = Me.GetCellsToClear
            Loop While (found.Count < 5)
        End Sub

        ''' <summary>
        ''' The index is Rng.Next Mod 7, which is 0 to 6 and matches the seven TileValues slots.
        ''' </summary>
        Public Function RandomTileValue() As Integer
            Return Me.TileValues(Me.Rng.Next Mod 7)
        End Function

        ''' <summary>
        ''' Cells are added row by row with y outer, so cell (x, y) lands at index y·8 + x. For
        ''' example, (3, 2) is at index 19.
        ''' </summary>
        Public Function GetAllCells() As List(Of Cell)
            Dim gems As New List(Of Cell)

            For y As Integer = 0 To 7

                For x As Integer = 0 To 7
                    gems.Add(Me.Cells(x, y))
                Next
            Next
            Return gems
        End Function

        ''' <summary>
        ''' This creates one Style label, sizes it with Fonts(0), places it near a cell or near the
        ''' screen centre with random jitter, clamps it to the board area, and appends it to
        ''' FloatingTexts.
        ''' </summary>
        Public Sub ShowFloatingText(ByVal text As String, Optional ByVal gem As Cell = Nothing, Optional ByVal brush As Brush = Nothing)

            Dim label As New Style
            label.Text = text
            ' ScaleX always starts at 0. ScaleY starts at 0.125 for the default white text and at
            ' 0.05 when a brush is given, which is the case for AddScore's threshold cues.
            label.ScaleX = 0

            If (brush Is Nothing) Then
                label.Fill = Me.WhiteBrush
                label.ScaleY = 0.125 ' Floating text looks better in white

            Else
                label.Fill = brush
                label.ScaleY = 0.05
            End If

            ' Top is 0 for text longer than five characters. Otherwise it is (Next Mod 3) − 1,
            ' which gives −1, 0 or 1, because Mod binds tighter than the minus.
            If (text.Length > 5) Then
                label.Top = 0
            Else
                Dim spread As Integer = 1
                label.Top = Me.Rng.Next Mod (spread * 2 + 1) - spread
            End If


            ' The width and height come from the 12 pt font regardless of how the label is later
            ' drawn. The clamps below rely on these values.
            Dim size As SizeF = Me.Canvas.MeasureString(text, Me.Fonts(0))
            label.Width = CInt(size.Width)
            label.Height = CInt(size.Height)
            If (gem Is Nothing) Then
                ' X and Y are built from the same metrics as Cell.ScreenX and Cell.ScreenY. Each
                ' gets up to one cell of jitter either way, and X is then shifted by half the text
                ' width to centre it.
                label.X = Geometry2.Layout.ScreenWidth \ 2 + Me.Rng.Next Mod (Geometry2.Layout.CellSize * 2) - Geometry2.Layout.CellSize - label.Width \ 2
                label.Y = Geometry2.Layout.ScreenHeight \ 2 + Me.Rng.Next Mod (Geometry2.Layout.CellSize * 2) - Geometry2.Layout.CellSize
            Else
                label.X = gem.ScreenX + Me.Rng.Next Mod (Geometry2.Layout.CellSize * 2) - Geometry2.Layout.CellSize - label.Width \ 2
                label.Y = gem.ScreenY + Me.Rng.Next Mod (Geometry2.Layout.CellSize * 2) - Geometry2.Layout.CellSize
            End If

            ' A position too close to the top or left is moved two cells in, not one. The far
            ' limits keep the text inside ScreenWidth and the eight rows.
            If (label.X < Geometry2.Layout.CellSize) Then
                label.X = Geometry2.Layout.CellSize * 2
            End If
            If (label.X > Geometry2.Layout.ScreenWidth - Geometry2.Layout.CellSize * 2) Then
                label.X = Geometry2.Layout.ScreenWidth - Geometry2.Layout.CellSize * 2
            End If
            If (label.Y < Geometry2.Layout.CellSize) Then
                label.Y = Geometry2.Layout.CellSize * 2
            End If
            If (label.Y + label.Height > Geometry2.Layout.BoardTop + 8 * Geometry2.Layout.CellSize) Then
                label.Y = Geometry2.Layout.BoardTop + 8 * Geometry2.Layout.CellSize - label.Height
            End If
            ' The label is only queued here. Nothing in this class removes individual labels;
            ' ClearFloatingTexts drops them all.
            Me.FloatingTexts.Add(label)
        End Sub

        Public Sub ClearFloatingTexts()
            Me.FloatingTexts.Clear()
        End Sub

#End Region
#Region "Gem Line Gathering"

        ''' <summary>
        ''' This returns the first run FindMatchLines finds, by asking for a limit of one line, or
        ''' an empty list when there is none. Callers test Count and never Nothing.
        ''' </summary>
        Public Function FindMatchLine(ByVal count As Integer, ByVal col As Span, ByVal row As Span, ByVal resetPerColumn As Boolean, ByVal searchWithinRow As Boolean) As List(Of Cell)
            Dim found As List(Of List(Of Cell)) = FindMatchLines(count, col, row, resetPerColumn, searchWithinRow, 1)
            If (found.Count > 0) Then
                Return found(0)
            End If
            Return New List(Of Cell)
        End Function

        ''' <summary>
        ''' Scans Cells for runs of equal Color and returns each run of at least minLineWidth cells.
        ''' With searchWithinRow the inner index is x, so runs are horizontal; otherwise they are
        ''' vertical. Stoppers with Power 1 join any run, and other Stoppers break it. A
        ''' stopAfterLinesFound of zero or less means no limit.
        ''' </summary>
        Public Function FindMatchLines(ByVal minLineWidth As Integer, ByVal col As Span, ByVal row As Span, ByVal resetPerColumn As Boolean, ByVal searchWithinRow As Boolean, ByVal stopAfterLinesFound As Integer) As List(Of List(Of Cell))
            ' A lineColor of −1 means the colour of the current run has not been fixed yet. It is
            ' reset after every emitted or broken run and then taken again from the first
            ' non-Stopper cell in the run.
            Dim lineColor As Integer = -1
            Dim current As Cell
            Dim lineCell As Cell

            Dim i As Integer
            Dim j As Integer

            Dim line As New List(Of Cell)
            Dim lines As New List(Of List(Of Cell))
            Dim outer As Integer
            ' The col span drives the outer loop and the row span the inner loop whatever the scan
            ' direction. When searchWithinRow is False, outer is the x index and the runs are
            ' vertical.
            For outer = col.StartPos To col.EndPos Step col.Distance ' Stepping through columns or rows as we are searching within a column or row.
                Dim inner As Integer
                For inner = row.StartPos To row.EndPos Step row.Distance
                    Dim goAhead As Boolean = False
                    Dim goDoOtherChecks As Boolean = False
                    If (searchWithinRow) Then
                        current = Me.Cells(inner, outer)
                    Else
                        current = Me.Cells(outer, inner)
                    End If

                    ' No color yet so find one
                    If (lineColor < 0) Then
                        For i = 0 To line.Count - 1
                            lineCell = line(i)
                            If (lineCell.Kind <> CellKind.Stopper) Then
                                lineColor = lineCell.Color
                                Exit For
                            End If
                        Next
                    End If

                    If (line.Count > 0) Then
                        ' A cell extends the run when it has the run's colour and is not a
                        ' Stopper, or when it is a Power 1 stopper. A Stopper with any other Power
                        ' always breaks the run.
                        If (current.Color = lineColor AndAlso current.Kind <> CellKind.Stopper) OrElse (current.Kind = CellKind.Stopper AndAlso current.Power = 1) Then
                            ' Normal gem that matches the color, or a gem stopper
                            line.Add(current)
                            ' With a step of 1, a run is checked only when it breaks or reaches
                            ' the last inner position, so each maximal run is returned once at its
                            ' full length. With a larger step it is checked after every added
                            ' cell, so with minLineWidth 2 each matching neighbour pair comes back
                            ' on its own. For example, equal cells at x = 0, 2 and 4 on a step-2
                            ' scan give (0,2) and then (2,4).
                            If (row.Distance > 1 OrElse inner = row.EndPos) Then
                                goAhead = True
                            End If
                            GoTo doChecks
                        End If
                    End If

                    ' The line is broken here
                    goAhead = True
                    goDoOtherChecks = True

doChecks:

                    If (goAhead) Then
                        ' After a run is stored, the working line keeps every cell except its
                        ' first. On the break path, the trimming below then reduces that remainder
                        ' to its trailing Power 1 stoppers before the current cell is added.
                        If (line.Count >= minLineWidth) Then ' The line is long enough
                            lines.Add(line)
                            Dim previous As List(Of Cell) = line
                            line = New List(Of Cell)
                            For i = 1 To previous.Count - 1
                                line.Add(previous(i))
                            Next
                            lineColor = -1
                            ' The limit is tested only after a line is added, so a limit of 1
                            ' returns as soon as the first run is found, and zero or a negative
                            ' value never returns early.
                            If (lines.Count >= stopAfterLinesFound AndAlso stopAfterLinesFound > 0) Then
                                Return lines
                            End If
                        End If

                        If (goDoOtherChecks) Then
                            ' This scans backwards for the last cell that is not a Power 1
                            ' stopper. When every cell is such a stopper, the loop runs out and j
                            ' ends at −1.
                            For j = line.Count - 1 To 0 Step -1
                                If (line(j).Kind <> CellKind.Stopper OrElse line(j).Power <> 1) Then
                                    Exit For
                                End If
                            Next
                            ' Found a non-matching gem
                            line.RemoveRange(0, j + 1)
                            line.Add(current)
                            lineColor = -1
                        End If
                    End If
                Next
                ' Without this, a run could continue from the end of one row or column into the
                ' start of the next. Every caller in this class passes True.
                If (resetPerColumn) Then
                    line.Clear()
                    lineColor = -1
                End If
            Next

            Return lines
        End Function

#End Region
#Region "Skills"

        ''' <summary>
        ''' This handles a click on a cell. Stoppers with Power 2 to 5 fire at once. Otherwise, a
        ''' click next to the current selection starts a swap or a spread, and any other click moves
        ''' or toggles the selection.
        ''' </summary>
        Public Sub OnCellSelected(ByVal gem As Cell)

            ' Every click starts a new turn for scoring, so combo factors and threshold cues in
            ' AddScore count from zero for whatever this click sets off.
            Me.ComboLevel = 0
            Me.TurnScore = 0

            Dim previousSelectedGem As Cell = Me.SelectedCell

            ' Powers 2, 3, 4 and 5 start the bomb, convert, countdown and freeze effects and drop
            ' any selection. Power 0 and Power 1 stoppers fall through and are selected or swapped
            ' like ordinary cells.
            If (gem.Kind = CellKind.Stopper) Then
                ' Gem stoppers cancel any current selection
                If (gem.Power = 2) Then
                    Audio.SoundPlayer.PlaySound(SoundSlot12, Channel0)
                    Me.SelectedCell = Nothing
                    Me.StartBomb(gem)
                    Return
                ElseIf (gem.Power = 3) Then
                    Audio.SoundPlayer.PlaySound(SoundSlot13, Channel0)
                    Me.SelectedCell = Nothing
                    Me.StartConvert(gem)
                    Return
                ElseIf (gem.Power = 4) Then
                    Audio.SoundPlayer.PlaySound(SoundSlot16, Channel2)
                    Me.SelectedCell = Nothing
                    Me.StartCountdown(gem)
                    Return
                ElseIf (gem.Power = 5) Then
                    Me.SelectedCell = Nothing
                    Me.StartFreeze(gem)
                    Return
                End If
            End If

            ' A Manhattan distance of 1 means the two cells share an edge. A diagonal neighbour
            ' has distance 2 and goes to the selection branch instead.
            If (previousSelectedGem IsNot Nothing AndAlso gem.ManhattanDistance(previousSelectedGem) = 1) Then
                ' There is a previous selection -> Initiates a switch of gems
                Me.SelectedCell = Nothing
                ' A selected Power 0 stopper followed by an adjacent non-Stopper starts a spread
                ' of that neighbour's colour. If the neighbour is also a Stopper, nothing starts
                ' and the selection is still cleared.
                If (previousSelectedGem.Kind = CellKind.Stopper AndAlso previousSelectedGem.Power = 0) Then

                    ' Detonator -
                    If (gem.Kind <> CellKind.Stopper) Then
                        Me.StartSpread(previousSelectedGem, gem)
                    End If
                Else
                    If (previousSelectedGem.Kind <> CellKind.Stopper OrElse (previousSelectedGem.Kind = CellKind.Stopper AndAlso previousSelectedGem.Power = 1)) Then
                        ' The cell clicked second is passed as From, and True lets the swap be
                        ' reversed.
                        Me.StartSwap(gem, previousSelectedGem, True)
                    End If
                End If
            Else
                ' No previous selection -> Just selects
                If (previousSelectedGem IsNot Nothing) Then
                    Me.SelectedCell = Nothing
                End If
                Audio.SoundPlayer.PlaySound(SoundSlot0, Channel0)
                ' Clicking the selected cell again leaves SelectedCell as Nothing, so a second
                ' click deselects. Clicking any other cell moves the selection to it.
                If (gem IsNot previousSelectedGem) Then
                    Me.SelectedCell = gem
                End If

            End If
        End Sub

        ''' <summary>
        ''' Despite its name, this returns the distinct cells at the Start of each hint segment from
        ''' GetHintMoves, in the order they first appear. FillBoard uses its count to require at
        ''' least five of them.
        ''' </summary>
        Public Function GetCellsToClear() As List(Of Cell)
            Dim lines As List(Of Segment) = GetHintMoves()
            Dim gems As New List(Of Cell)
            Dim i As Integer
            For i = 0 To lines.Count - 1
                Dim line As Segment = lines(i)
                Dim gem As Cell = Me.Cells(line.Start.X, line.Start.Y)
                If (Not gems.Contains(gem)) Then
                    gems.Add(gem)
                End If
            Next
            Return gems

        End Function


#Region "Hint Moves"
        ''' <summary>
        ''' This builds a list of Segments in which the first point is a cell to move and the second
        ''' its target. It covers moves that fill the gap in a split pair, moves that extend an
        ''' adjacent pair, and special stoppers that can be used on their own. Entries are not
        ''' deduplicated, so one move can appear more than once.
        ''' </summary>
        Public Function GetHintMoves() As List(Of Segment)
            Dim i As Integer
            Dim lineColor As Integer

            Dim fromX As Integer = 0
            Dim fromY As Integer = 0
            Dim toX As Integer = 0
            Dim toY As Integer = 0
            Dim tryfrom As Point
            Dim tryto As Point

            Dim lines As New List(Of Segment)

            ' The step-2 scans over even and odd starting positions, in both directions, return
            ' every pair of equal cells that has exactly one cell between them.
            Dim gemLines As New List(Of List(Of Cell))
            ' Pairs with one cell between them
            Me.AppendLines(gemLines, Me.FindMatchLines(2, New Span(0, 7), New Span(0, 7, 2), True, True, -1))
            Me.AppendLines(gemLines, Me.FindMatchLines(2, New Span(0, 7), New Span(1, 7, 2), True, True, -1))
            Me.AppendLines(gemLines, Me.FindMatchLines(2, New Span(0, 7), New Span(0, 7, 2), True, False, -1))
            Me.AppendLines(gemLines, Me.FindMatchLines(2, New Span(0, 7), New Span(1, 7, 2), True, False, -1))

            For i = 0 To gemLines.Count - 1
                Dim pair As List(Of Cell) = gemLines(i)
                Dim first As Cell = pair(0)
                Dim second As Cell = pair(1)

                ' get the color
                lineColor = WildcardValue
                If (first.Kind <> CellKind.Stopper) Then
                    lineColor = first.Color
                ElseIf (second.Kind <> CellKind.Stopper) Then
                    lineColor = second.Color
                End If


                fromX = first.X
                fromY = first.Y
                toX = second.X
                toY = second.Y

                ' fromY equal to toY, the False case, means both cells are in the same row, so the
                ' pair is horizontal.
                Select Case fromY <> toY
                    Case False
                        ' If the line is horizontal
                        tryfrom = New Point(fromX - 1, fromY)

                        ' 1. you're going to move the gem to the left of the line
                        If (Me.IsMatchingCell(lineColor, tryfrom.X, tryfrom.Y)) Then
                            ' For example, with a pair at (2,4) and (4,4) and a matching cell at
                            ' (1,4), moving (4,4) into the gap at (3,4) lines up 1, 2 and 3.
                            lines.Add(New Segment(second.ToPoint, New Point(fromX + 1, fromY)))
                        End If

                        ' 2. you're going to move the gem to the right of the line
                        tryfrom = New Point(toX + 1, toY)
                        If (Me.IsMatchingCell(lineColor, tryfrom.X, tryfrom.Y)) Then
                            ' try move it to the right of the line
                            lines.Add(New Segment(first.ToPoint, New Point(toX - 1, toY)))
                        End If

                        ' 3. you're going to move the adjacent upper gem
                        tryfrom = New Point(fromX + 1, fromY - 1)
                        tryto = New Point(fromX + 1, fromY)
                        If (Me.IsMatchingCell(lineColor, tryfrom.X, tryfrom.Y)) Then
                            lines.Add(New Segment(tryfrom, tryto))
                        End If

                        ' 4. you're going to move the adjacent lower gem
                        tryfrom = New Point(fromX + 1, fromY + 1)
                        tryto = New Point(fromX + 1, fromY)
                        If (Me.IsMatchingCell(lineColor, tryfrom.X, tryfrom.Y)) Then
                            lines.Add(New Segment(tryfrom, tryto))
                        End If


                    Case Else
                        ' vertical line
                        ' 1. you're going to move the gem to the top of the line
                        If (Me.IsMatchingCell(lineColor, fromX, fromY - 1)) Then
                            lines.Add(New Segment(second.ToPoint, New Point(fromX, fromY + 1)))
                        End If
                        ' 2. you're going to move the gem to the bottom of the line
                        If (Me.IsMatchingCell(lineColor, toX, toY + 1)) Then
                            lines.Add(New Segment(first.ToPoint, New Point(toX, toY - 1)))
                        End If
                        ' 3. you're going to move the adjacent left gem
                        tryfrom = New Point(fromX - 1, fromY + 1)
                        tryto = New Point(fromX, fromY + 1)
                        If (Me.IsMatchingCell(lineColor, tryfrom.X, tryfrom.Y)) Then
                            lines.Add(New Segment(tryfrom, tryto))
                        End If
                        ' 4. you're going to move the adjacent right gem
                        tryfrom = New Point(fromX + 1, fromY + 1)
                        tryto = New Point(fromX, fromY + 1)
                        If (Me.IsMatchingCell(lineColor, tryfrom.X, tryfrom.Y)) Then
                            lines.Add(New Segment(tryfrom, tryto))
                        End If
                End Select

            Next

            ' With step-1 scans, a run of three or more comes back whole, and only its first two
            ' cells are used below as the pair.
            gemLines.Clear()
            ' Adjacent pairs
            Me.AppendLines(gemLines, Me.FindMatchLines(2, New Span(0, 7), New Span(0, 7), True, True, -1))
            Me.AppendLines(gemLines, Me.FindMatchLines(2, New Span(0, 7), New Span(0, 7), True, False, -1))
            For i = 0 To gemLines.Count - 1
                Dim pair As List(Of Cell) = gemLines(i)
                Dim first As Cell = pair(0)
                Dim second As Cell = pair(1)

                ' get the color
                lineColor = WildcardValue
                If (first.Kind <> CellKind.Stopper) Then
                    lineColor = first.Color
                ElseIf (second.Kind <> CellKind.Stopper) Then
                    lineColor = second.Color
                End If


                fromX = first.X
                fromY = first.Y
                toX = second.X
                toY = second.Y

                Select Case (fromY <> toY)
                    Case False
                        ' If the line is horizontal
                        ' 1. you're going to move the adjacent upper left gem
                        If (Me.IsMatchingCell(lineColor, fromX - 1, fromY - 1)) Then
                            lines.Add(New Segment(New Point(fromX - 1, fromY - 1), New Point(fromX - 1, fromY)))
                        End If
                        ' 2. you're going to move the adjacent lower left gem
                        If (Me.IsMatchingCell(lineColor, fromX - 1, fromY + 1)) Then
                            lines.Add(New Segment(New Point(fromX - 1, fromY + 1), New Point(fromX - 1, fromY)))
                        End If
                        ' 3. you're going to move the adjacent lower right gem
                        If (Me.IsMatchingCell(lineColor, toX + 1, toY + 1)) Then
                            lines.Add(New Segment(New Point(toX + 1, toY + 1), New Point(toX + 1, toY)))
                        End If
                        ' 4. you're going to move the adjacent upper right gem
                        If (Me.IsMatchingCell(lineColor, toX + 1, toY - 1)) Then
                            lines.Add(New Segment(New Point(toX + 1, toY - 1), New Point(toX + 1, toY)))
                        End If

                    Case Else
                        ' If the line is verticle
                        ' 1. you're going to move the adjacent upper left gem
                        If (Me.IsMatchingCell(lineColor, fromX - 1, fromY - 1)) Then
                            lines.Add(New Segment(New Point(fromX - 1, fromY - 1), New Point(fromX, fromY - 1)))
                        End If
                        ' 2. you're going to move the adjacent upper right gem
                        If (Me.IsMatchingCell(lineColor, fromX + 1, fromY - 1)) Then
                            lines.Add(New Segment(New Point(fromX + 1, fromY - 1), New Point(fromX, fromY - 1)))
                        End If
                        ' 3. you're going to move the adjacent lower left gem
                        If (Me.IsMatchingCell(lineColor, toX - 1, toY + 1)) Then
                            lines.Add(New Segment(New Point(toX - 1, toY + 1), New Point(toX, toY + 1)))
                        End If
                        ' 4. you're going to move the adjacent lower right gem
                        If (Me.IsMatchingCell(lineColor, toX + 1, toY + 1)) Then
                            lines.Add(New Segment(New Point(toX + 1, toY + 1), New Point(toX, toY + 1)))
                        End If
                End Select

            Next

            ' Single Moves
            For y As Integer = 0 To 7

                For x As Integer = 0 To 7
                    ' Special tiles that can be used on their own

                    Dim gem As Cell = Me.Cells(x, y)
                    If (gem.Kind = CellKind.Stopper) Then
                        ' One segment is added for each in-bounds orthogonal neighbour that is not
                        ' a Stopper, the same condition StartSpread needs.
                        If (gem.Power = 0) Then
                            ' Shift
                            If (gem.X > 0 AndAlso Me.Cells(gem.X - 1, gem.Y).Kind <> CellKind.Stopper) Then
                                lines.Add(New Segment(New Point(gem.X, gem.Y), New Point(gem.X - 1, gem.Y)))
                            End If
                            If (gem.X < 7 AndAlso Me.Cells(gem.X + 1, gem.Y).Kind <> CellKind.Stopper) Then
                                lines.Add(New Segment(New Point(gem.X, gem.Y), New Point(gem.X + 1, gem.Y)))
                            End If
                            If (gem.Y > 0 AndAlso Me.Cells(gem.X, gem.Y - 1).Kind <> CellKind.Stopper) Then
                                lines.Add(New Segment(New Point(gem.X, gem.Y), New Point(gem.X, gem.Y - 1)))
                            End If
                            If (gem.Y < 7 AndAlso Me.Cells(gem.X, gem.Y + 1).Kind <> CellKind.Stopper) Then
                                lines.Add(New Segment(New Point(gem.X, gem.Y), New Point(gem.X, gem.Y + 1)))
                            End If
                        ElseIf (gem.Power <> 1) Then
                            ' A segment from a cell to itself marks a one-click move.
                            lines.Add(New Segment(New Point(gem.X, gem.Y), New Point(gem.X, gem.Y)))
                        End If
                    End If
                Next
            Next


            Return lines
        End Function

#End Region

#End Region
#Region "Skill Triggers"
        ''' <summary>
        ''' Each call clears at most one run. Runs of five or more are preferred anywhere on the
        ''' board, then four or more, then three or more, and rows come before columns at each
        ''' length. The combo level rises after scoring, so a turn's first clear scores at factor 1
        ''' and the second at 4/3.
        ''' </summary>
        Public Function TryClearMatch() As Boolean
            Dim line As New List(Of Cell)
            Dim lineLength As Integer
            For lineLength = 5 To MinMatch Step -1

                line = Me.FindMatchLine(lineLength, New Span(0, 7), New Span(0, 7), True, True)

                If (line.Count > 0) Then
                    Me.ClearMatch(line)
                    Me.ComboLevel += 1
                    Return True
                End If
                line = Me.FindMatchLine(lineLength, New Span(0, 7), New Span(0, 7), True, False)

                If (line.Count > 0) Then
                    Me.ClearMatch(line)
                    Me.ComboLevel += 1
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' This scores the run, plays its sound, and hands the cells to either the area blast or
        ''' the plain removal effect.
        ''' </summary>
        Public Sub ClearMatch(ByVal gemLine As List(Of Cell))
            Dim hasBomb As Boolean
            Dim lineColor As Integer = -1
            Dim i As Integer
            Dim tile As Cell
            For i = 0 To gemLine.Count - 1
                If (gemLine(i).Kind <> CellKind.Stopper) Then
                    lineColor = gemLine(i).Color
                    Exit For
                End If
            Next

            ' The colour comes from the first non-Stopper cell. A run made only of Stoppers gets a
            ' flat 1000 points, before the combo factor is applied.
            If (lineColor >= 0) Then
                Me.AddScore(Me.GetLinePoints(lineColor, gemLine.Count), gemLine(0))
            Else
                Me.AddScore(1000, gemLine(0))
            End If
            ' Only a run of exactly five gets the floating text over its middle cell and the other
            ' sound. Runs of six or more take the plain branch.
            If (gemLine.Count = 5) Then
                Me.ShowFloatingText(StringDecoder.DecodeBase64Unicode("SgBhAGMAawBwAG8AdAA="), gemLine(2))
                Audio.SoundPlayer.PlaySound(SoundSlot14, Channel0)
            Else
                Audio.SoundPlayer.PlaySound(SoundSlot1, Channel0)
            End If

            hasBomb = False
            Dim j As Integer
            For j = 0 To gemLine.Count - 1
                tile = gemLine(j)
                If (tile.Kind = CellKind.Bomb) Then
                    hasBomb = True
                    Exit For
                End If
            Next

            ' A Bomb anywhere in the line turns the clear into an area blast.
            If (hasBomb) Then
                Me.ExplodeArea(gemLine)
            Else
                ' Plain clears always use the big-explosion speeds and a boost of 0. The false
                ' flag keeps Continues True unless the line holds all 64 cells.
                Me.StartRemoval(gemLine, False, True, 0)
            End If
        End Sub

#Region "Blasting Gems"

#Region "Blast Points"

        ' Returns what the number of points this is worth.
        Public Function GetCellScore(ByVal gem As Cell) As Integer
            ' A Stopper is worth nothing. Any other cell is worth its colour's three-cell entry,
            ' because GetLinePoints raises a length of 1 to 3. For example, colour 1 gives 15.
            If (gem.Kind = CellKind.Stopper) Then
                Return 0
            End If

            Return Me.GetLinePoints(gem.Color, 1)
        End Function

#End Region
#Region "Necklace"
        ''' <summary>
        ''' color indexes one of the 11 rows, so Color values must lie in 0..10. Length is clamped to
        ''' 3..5: color 1 with length 4 gives 50, and a seven-cell line scores as five.
        ''' </summary>
        Public Function GetLinePoints(ByVal color As Integer, ByVal lineLength As Integer) As Integer
            'Input line length is 3, 4, or 5
            Static pointTable(,) As Integer = {{5, 15, 45}, {15, 50, 150}, {10, 30, 100}, {25, 75, 200}, {2, 6, 15}, {1, 3, 10}, {3, 10, 30}, {100, 350, 1000}, {7, 20, 60}, {250, 1250, 5000}, {50, 150, 500}}

            ' Line length is: - 3, 4, 5 
            If (lineLength < MinMatch) Then
                lineLength = MinMatch
            End If
            If (lineLength > 5) Then
                lineLength = 5
            End If
            ' The column is lineLength − 3, so the clamped lengths 3, 4 and 5 select columns 0, 1
            ' and 2.
            Return pointTable(color, lineLength - MinMatch)
        End Function
        ''' <summary>
        ''' This returns the points actually added. The base points are scaled by the combo factor
        ''' and rounded, raised to at least 1, then scaled by the multiplier and rounded again.
        ''' </summary>
        Public Function AddScore(ByVal points As Integer, ByVal gem As Cell, Optional ByVal multiplier As Double = 1) As Integer
            Dim previousScore As Integer
            Dim textBrush As Brush

            previousScore = Me.TurnScore
            ' The / operator gives a floating-point result and CInt rounds to nearest, with ties
            ' to even. For example, 50 points at ComboLevel 2 gives 50 × 1.667 = 83.3, so 83.
            points = CInt(points * (1 + Me.ComboLevel / 3))
            If (points <= 0) Then
                points = 1
            End If

            ' The minimum of 1 is applied before the multiplier. With ExplodeArea's 1.1, the 83
            ' above becomes 91.3, so 91 is added.
            points = CInt(points * multiplier)

            Me.TurnScore += points
            Me.TotalScore += points

            Me.ShowFloatingText(String.Format(StringDecoder.DecodeBase64Unicode("ewAwADoARAB9AA=="), points), gem)


            ' Threshold messages
            textBrush = Nothing
            ' message stays Nothing unless one of the threshold branches runs, and the check below
            ' depends on that to decide whether a cue is shown.
            Dim message As String = Nothing

            ' Only the highest threshold crossed by this single addition gets a cue. For example,
            ' with Low 100 and Mid 300, a jump from 90 to 320 plays only the Mid sound and shows
            ' coral text.
            If (previousScore < Me.HighThreshold And Me.TurnScore >= Me.HighThreshold) Then
                Audio.SoundPlayer.PlaySound(SoundSlot7, Channel0)
                textBrush = Me.GreenBrush
                message = ""
            ElseIf (previousScore < Me.MidThreshold And Me.TurnScore >= Me.MidThreshold) Then
                Audio.SoundPlayer.PlaySound(SoundSlot3, Channel0)
                textBrush = Me.CoralBrush
                message = ""
            ElseIf (previousScore < Me.LowThreshold And Me.TurnScore >= Me.LowThreshold) Then
                Audio.SoundPlayer.PlaySound(SoundSlot6, Channel0)
                textBrush = Me.KhakiBrush
                message = ""
            End If

            If (message IsNot Nothing) Then
                Me.ShowFloatingText(message, gem, textBrush)
            End If

            Return points
        End Function

#End Region
#Region "Solar Flare"
        ''' <summary>
        ''' This only fills Removal's fields. Both modes start at speed 0.8, and a big explosion
        ''' doubles the slow speed and the weight from 0.2 to 0.4.
        ''' </summary>
        Public Sub StartRemoval(ByVal gemLine As List(Of Cell), ByVal allGems As Boolean, ByVal bigExplosion As Boolean, ByVal blastBackgroundBoost As Integer)
            Me.Removal.IsActive = True
            Me.Removal.Cells = gemLine
            Me.Removal.IsFullBoard = allGems
            Me.Removal.Score = blastBackgroundBoost
            ' Continues is False when the full-board flag is set or the list holds all 64 cells.
            Me.Removal.Continues = Not (allGems OrElse gemLine.Count = 64)
            If (bigExplosion) Then
                Me.Removal.BaseSpeed = 0.8
                Me.Removal.SlowSpeed = 0.4
                Me.Removal.Weight = 0.4
            Else
                Me.Removal.BaseSpeed = 0.8
                Me.Removal.SlowSpeed = 0.2
                Me.Removal.Weight = 0.2
            End If
            Me.Removal.Speed = Me.Removal.BaseSpeed
        End Sub
#End Region
#Region "Slam"
        ''' <summary>
        ''' The swap runs over six frames, and canReverse is kept as IsReverse.
        ''' </summary>
        Public Sub StartSwap(ByVal gemFrom As Cell, ByVal gemTo As Cell, ByVal canReverse As Boolean)
            Me.Swap.IsActive = True
            Me.Swap.From = gemFrom
            Me.Swap.To = gemTo
            Me.Swap.Frame = 0
            Me.Swap.TotalFrames = 6

            ' Per-frame offset in pixels: a move from x=4 to x=3 gives CellSize/6 per frame, one
            ' full cell over the six frames. From is the cell clicked second.
            Me.Swap.DeltaX = (gemFrom.X - gemTo.X) / Me.Swap.TotalFrames * Geometry2.Layout.CellSize
            Me.Swap.DeltaY = (gemFrom.Y - gemTo.Y) / Me.Swap.TotalFrames * Geometry2.Layout.CellSize

            ' The current offsets of both cells are saved as the starting points for the
            ' animation.
            Me.Swap.FromX = gemFrom.OffsetX
            Me.Swap.FromY = gemFrom.OffsetY
            Me.Swap.ToX = gemTo.OffsetX
            Me.Swap.ToY = gemTo.OffsetY
            Me.Swap.IsReverse = canReverse

        End Sub
#End Region
#Region "Blast"
        ''' <summary>
        ''' The line comes from FindMatchLines in scan order, so its first cell has the lowest
        ''' coordinates and its last the highest. This is only reached with a line holding a Bomb
        ''' cell, which is not a Stopper, so lineColor below is always set.
        ''' </summary>
        Public Sub ExplodeArea(ByVal gemLine As List(Of Cell))
            ' This builds the blast area from the line's surroundings, chains any bombs inside it,
            ' drops a random half of the outer edge, scores everything, empties every cell in the
            ' area, and starts the Clearing effect with two particles per cell.
            Audio.SoundPlayer.PlaySound(SoundSlot4, Channel0)
            Dim first As Cell = gemLine(0)
            Dim last As Cell = gemLine(gemLine.Count - 1)
            Dim x As Integer = 0
            Dim y As Integer
            Dim minX As Integer
            Dim minY As Integer
            minX = 0
            minY = 0
            Dim maxX As Integer = 0
            Dim maxY As Integer = 0
            Dim area As New List(Of Cell)
            ' The first stage takes the line's own bounding box widened by one cell on each side
            ' and clipped to 0..7. For example, the line (2,3) to (5,3) gives x from 1 to 6 and y
            ' from 2 to 4, which is 18 cells.
            minX = Math.Max(first.X - 1, 0)
            minY = Math.Max(first.Y - 1, 0)
            maxX = Math.Min(last.X + 1, 7)
            maxY = Math.Min(last.Y + 1, 7)

            ' Stage 1 - the cells around the line

            Dim i As Integer
            Dim k As Integer
            Dim gem As Cell
            For x = minX To maxX
                For y = minY To maxY
                    gem = Me.Cells(x, y)
                    area.Add(gem)
                Next
            Next

            Dim added As List(Of Cell)
' Each Bomb in the area pulls in its own 3x3 neighbourhood. The pass repeats until nothing new is
' added, so bombs reached by the blast chain on. Every pass adds at least one cell not yet in the
' area, so it ends after at most 64 passes.
Stage2:
            added = New List(Of Cell)
            For i = 0 To area.Count - 1
                gem = area(i)
                If (gem.Kind = CellKind.Bomb) Then
                    minX = Math.Max(gem.X - 1, 0)
                    minY = Math.Max(gem.Y - 1, 0)
                    maxX = Math.Min(gem.X + 1, 7)
                    maxY = Math.Min(gem.Y + 1, 7)
                    For x = minX To maxX
                        For y = minY To maxY
                            If (Not area.Contains(Me.Cells(x, y)) AndAlso Not added.Contains(Me.Cells(x, y))) Then
                                added.Add(Me.Cells(x, y))
                            End If
                        Next
                    Next
                End If
            Next
            For k = 0 To added.Count - 1
                gem = added(k)
                area.Add(gem)

            Next
            If (added.Count <> 0) Then
                GoTo Stage2
            End If
            ' The bounding box is recomputed over the whole area after chaining. The 10000 and 0
            ' starting values are always replaced, because the area contains at least the line's
            ' own cells.
            minX = 10000
            maxX = 0
            minY = 10000
            maxY = 0
            For i = 0 To area.Count - 1
                gem = area(i)
                If (gem.X < minX) Then
                    minX = gem.X
                End If
                If (gem.Y < minY) Then
                    minY = gem.Y
                End If
                If (gem.X > maxX) Then
                    maxX = gem.X
                End If
                If (gem.Y > maxY) Then
                    maxY = gem.Y
                End If
            Next

            ' Get the gems which are on the edges
            Dim edges As New List(Of Cell)
            ' Edge cells are those on the final bounding box. Bombs and the line's own cells are
            ' never candidates, so they are never dropped.
            For i = 0 To area.Count - 1
                gem = area(i)
                If (gem.Kind <> CellKind.Bomb AndAlso Not gemLine.Contains(gem) AndAlso (gem.X = minX Or gem.X = maxX Or gem.Y = minY Or gem.Y = maxY)) Then
                    edges.Add(gem)
                End If
            Next

            ' Half of the non-bomb edge cells outside the line, rounded down (7 give 3), are
            ' dropped at random so the blast outline is ragged.
            i = edges.Count \ 2
            While (i > 0)
                k = Me.Rng.Next Mod edges.Count
                gem = edges(k)
                edges.RemoveAt(k)
                area.Remove(gem)
                i = i - 1
            End While

            Dim lineColor As Integer = -1
            For k = 0 To gemLine.Count - 1
                If (gemLine(k).Kind <> CellKind.Stopper) Then
                    lineColor = gemLine(k).Color
                    Exit For
                End If
            Next

            ' The bonus is added up after the edge cells are dropped, so dropped cells earn
            ' nothing. Line cells are left out here because GetLinePoints already pays for them.
            Dim bonus As Integer = 0
            For k = 0 To area.Count - 1
                gem = area(k)
                If (Not gemLine.Contains(gem)) Then
                    bonus += Me.GetCellScore(gem)
                End If
            Next

            ' The bonus and the line value are added together before AddScore applies the combo
            ' factor, the minimum of 1 and the 1.1 multiplier.
            Me.AddScore(bonus + Me.GetLinePoints(lineColor, gemLine.Count), gemLine(0), 1.1)

            ' The particle list and the six per-Power stopper counts are reset, so they describe
            ' only this blast.
            Me.Clearing.Particles.Clear()
            For i = 0 To 5
                Me.Clearing.PowerCounts(i) = 0
            Next
            For i = 0 To area.Count - 1
                gem = area(i)
                ' Every cell left in the area becomes Empty and unflagged. Depth keeps its old
                ' colour, while Color itself is left unchanged here.
                gem.IsFlagged = False
                If (gem.Kind = CellKind.Stopper) Then
                    ' Power is 0 to 5 from MarkSpecialTile, matching the six PowerCounts slots.
                    Me.Clearing.PowerCounts(gem.Power) += 1
                End If
                gem.Kind = CellKind.Empty
                gem.Depth = gem.Color
                For k = 0 To 1
                    Dim particle As New Stats
                    ' Each particle starts at a random pixel inside its cell's square.
                    particle.X = gem.ScreenX + Me.Rng.Next Mod Geometry2.Layout.CellSize
                    particle.Y = gem.ScreenY + Me.Rng.Next Mod Geometry2.Layout.CellSize
' The two values are redrawn until at least one exceeds 2·CellSize, out of a 0 to 3·CellSize
' range. Each then gets a random sign, so no particle has both values small.
Redo:
                    particle.DeltaX = Me.Rng.Next Mod (Geometry2.Layout.CellSize * 3)
                    particle.DeltaY = Me.Rng.Next Mod (Geometry2.Layout.CellSize * 3)
                    If (particle.DeltaX <= Geometry2.Layout.CellSize * 2 AndAlso particle.DeltaY <= Geometry2.Layout.CellSize * 2) Then
                        GoTo Redo
                    End If
                    If (Me.Rng.Next Mod 2 = 0) Then
                        particle.DeltaX = -particle.DeltaX
                    End If
                    If (Me.Rng.Next Mod 2 = 0) Then
                        particle.DeltaY = -particle.DeltaY
                    End If
                    Me.Clearing.Particles.Add(particle)
                Next
            Next

            ' Removed holds the line and Affected holds the full blast area, including the line
            ' and any chained bomb cells.
            Me.Clearing.IsActive = True
            Me.Clearing.Removed = gemLine
            Me.Clearing.Affected = area
            Me.Clearing.Frame = 0
            Clearing.Phase = 0
            Clearing.Age = 0
            Clearing.IsFinal = True
        End Sub
#End Region
#Region "Solar Flair"
        ''' <summary>
        ''' This arms the spread effect for the colour of the non-Stopper cell next to the
        ''' detonator. Every cell's Depth is set to that colour, and the first outline starts at the
        ''' detonator.
        ''' </summary>
        Public Sub StartSpread(ByVal gemDetonator As Cell, ByVal gemRightClicked As Cell)
            Me.Spreading.IsActive = True
            Me.Spreading.Visited.Clear()
            Me.Spreading.Outlines.Clear()
            Me.Spreading.Source = Nothing

            Me.Spreading.TargetColor = gemRightClicked.Color
            Me.Spreading.Origin = gemRightClicked
            Me.Spreading.Step = 0
            Me.Spreading.Progress = 0
            gemDetonator.Depth = gemRightClicked.Color
            Dim outline As New Shapes.ShapeOutline
            outline.Start = gemDetonator
            Me.Spreading.Outlines.Add(outline)
            Dim tile As Cell
            For y As Integer = 0 To 7
                For x As Integer = 0 To 7
                    tile = Me.Cells(x, y)
                    tile.Depth = gemRightClicked.Color

                    ' Visited starts with every cell of the target colour whose Kind is Empty,
                    ' plus the clicked cell itself, even if its Kind is not Empty.
                    If ((tile.Color = Me.Spreading.TargetColor AndAlso tile.Kind = CellKind.Empty) OrElse tile Is gemRightClicked) Then
                        Me.Spreading.Visited.Add(tile)
                    End If
                Next
            Next

        End Sub
#End Region
#Region "Rainbow"
        ''' <summary>
        ''' This starts the bomb effect on the clicked stopper with a radius of 4. The cell keeps
        ''' its Stopper kind here.
        ''' </summary>
        Public Sub StartBomb(ByVal gem As Cell)
            Me.Bomb.IsActive = True
            Me.Bomb.Frame = 0
            Me.Bomb.Radius = 4
            Me.Bomb.Detonated = True
            Me.Bomb.Center = gem
        End Sub
#End Region
#Region "Rock"
        ''' <summary>
        ''' The clicked stopper becomes an ordinary cell with a random colour as soon as the convert
        ''' effect starts. That effect's rings are the Edges lists built in the constructor.
        ''' </summary>
        Public Sub StartConvert(ByVal gem As Cell)
            Me.Converting.IsActive = True
            Me.Converting.Frame = 0
            Me.Converting.MaxFrames = 8
            Me.Converting.Step = 0
            gem.Kind = CellKind.Empty
            gem.Color = Me.RandomTileValue
        End Sub
#End Region
#Region "Ride-in"
        ''' <summary>
        ''' As with convert, the stopper that triggers the freeze becomes an ordinary cell with a
        ''' random colour.
        ''' </summary>
        Public Sub StartFreeze(ByVal gem As Cell)
            Me.Freezing.IsActive = True
            Me.Freezing.Elapsed = 0
            Me.Freezing.Duration = 3
            Me.Freezing.Stage = 0
            Me.Freezing.Counter = 0
            ' The delay is 16 plus a value from 0 to 7, so it ranges from 16 to 23.
            Me.Freezing.Delay = 16 + Me.Rng.Next Mod 8
            gem.Kind = CellKind.Empty
            gem.Color = Me.RandomTileValue
            Audio.SoundPlayer.PlaySound(SoundSlot21, Channel0)
        End Sub
#End Region
#Region "Steal"
        ''' <summary>
        ''' The target keeps its Stopper kind, and the limit is 30 plus a value from 0 to 19, so 30
        ''' to 49.
        ''' </summary>
        Public Sub StartCountdown(ByVal gem As Cell)
            Me.Countdown.IsActive = True
            Me.Countdown.Elapsed = 0
            Me.Countdown.Limit = 30
            Me.Countdown.Limit += Me.Rng.Next Mod 20
            Me.Countdown.Target = gem
        End Sub

#End Region
#Region "Utility functions"

        ''' <summary>
        ''' This adds each run list from source to dest in order, without merging or deduplicating
        ''' them.
        ''' </summary>
        Public Sub AppendLines(ByRef dest As List(Of List(Of Cell)), ByVal source As List(Of List(Of Cell)))
            For Each gemList As List(Of Cell) In source
                dest.Add(gemList)
            Next
        End Sub

        ''' <summary>
        ''' This is the test that GetHintMoves uses for a candidate cell. Cells off the board never
        ''' match, even for the wildcard, Power 1 stoppers match any colour, other stoppers never
        ''' match, and any other cell must have exactly the given colour.
        ''' </summary>
        Public Function IsMatchingCell(ByVal color As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
            If ((x < 0 OrElse x >= 8) OrElse (y < 0 OrElse y > 7)) Then
                Return False
            End If

            ' Wildcard?
            If ((color = WildcardValue)) Then
                Return True
            End If

            Dim gem As Cell = Me.Cells(x, y)
            If (gem.Kind = CellKind.Stopper) Then
                Return (gem.Power = 1)
            End If
            Return (color = gem.Color)
        End Function


        ''' <summary>
        ''' Lines of three or fewer are left as they are. A four becomes a Bomb half the time and a
        ''' stopper otherwise, and five or more always gives a stopper.
        ''' </summary>
        Public Sub MarkSpecialTile(ByVal line As List(Of Cell))
            If (line.Count <= MinMatch) Then
                Return
            End If

            Dim index As Integer = Me.Rng.Next Mod line.Count
            Dim tile As Cell = line(index)
            tile.IsFlagged = True
            Dim makeBomb As Boolean
            If (line.Count = 4) Then
                ' Rng.Next Mod 2 gives 0 or 1, and CBool turns these into False and True, so a run
                ' of four becomes a Bomb in about half of the cases.
                makeBomb = CBool(Me.Rng.Next Mod 2)
            Else
                makeBomb = False
            End If
            If (makeBomb) Then
                ' Morph into bomb
                tile.Kind = CellKind.Bomb
                Dim oldCost As Integer = tile.Color
                ' The colour is re-rolled until it differs from the old one, so this loop ends
                ' only if TileValues holds at least two different values.
                Do
                    ' Make sure the bomb gets a different color
                    tile.Color = Me.RandomTileValue
                Loop While (tile.Color = oldCost)
                Audio.SoundPlayer.PlaySound(SoundSlot9, Channel0)
            Else
                ' Morph into stopper 
                tile.Kind = CellKind.Stopper
                ' Power takes a value from 0 to 5, matching ClearState's six PowerCounts slots and
                ' the cases that OnCellSelected and GetHintMoves handle.
                tile.Power = Me.Rng.Next Mod 6
                Audio.SoundPlayer.PlaySound(SoundSlot10, Channel0)
            End If
        End Sub
#End Region
#End Region
#End Region
#Region "Child Classes"
        ''' <summary>
        ''' StartFreeze sets these fields: a duration of 3, a random delay of 16 to 23, and zeroed
        ''' counters.
        ''' </summary>
        Public Class FreezeState
            Public IsActive As Boolean
            Public Elapsed As Integer
            Public Duration As Integer
            Public Stage As Integer
            Public Counter As Integer
            Public Delay As Integer
        End Class
        ''' <summary>
        ''' StartSpread clears and seeds Visited and Outlines, and sets TargetColor and Origin from
        ''' the cell next to the detonator.
        ''' </summary>
        Public Class SpreadState
            Public IsActive As Boolean
            Public [Step] As Integer
            Public Progress As Integer
            Public Visited As New List(Of Cell)
            Public Outlines As New List(Of Shapes.ShapeOutline)
            Public Source As Cell
            Public TargetColor As Integer
            Public Origin As Cell
        End Class
        ''' <summary>
        ''' StartSwap fills this with the two cells, their starting offsets, per-frame pixel deltas
        ''' over six frames, and the reverse flag.
        ''' </summary>
        Public Class SwapState
            Public IsActive As Boolean ' slam
            Public From As Cell
            Public [To] As Cell
            Public DeltaX As Double
            Public DeltaY As Double
            Public FromX As Double
            Public FromY As Double
            Public ToX As Double
            Public ToY As Double
            Public Frame As Integer
            Public TotalFrames As Integer
            Public IsReverse As Boolean
        End Class
        ''' <summary>
        ''' In this class HighlightState is only switched off by ResetBoard and read by IsBusy.
        ''' </summary>
        Public Class HighlightState
            Public IsActive As Boolean
            Public Cells As New List(Of Cell)
            Public Start As Integer
            Public Span As Integer
            Public Pulsing As Boolean
        End Class
        ''' <summary>
        ''' StartBomb fills this with the clicked stopper as Center, a radius of 4 and Detonated set
        ''' to True.
        ''' </summary>
        Public Class BombState
            Public IsActive As Boolean
            Public Frame As Integer
            Public Radius As Integer
            Public Detonated As Boolean
            Public Center As Cell
        End Class
        ''' <summary>
        ''' Edges holds the three rings of cells built in the constructor, from ring 0 at the board
        ''' edge inwards. Each ring is in anticlockwise order.
        ''' </summary>
        Public Class ConvertState
            Public IsActive As Boolean
            Public Frame As Integer
            Public MaxFrames As Integer
            Public [Step] As Integer
            Public Edges(2) As List(Of Cell)
        End Class
        Public Class CountdownState
            Public IsActive As Boolean
            Public Elapsed As Integer
            Public Limit As Integer
            Public Target As Cell
        End Class
        ''' <summary>
        ''' StartRemoval fills this with the cells to remove, the speed settings, the full-board
        ''' flag and Continues.
        ''' </summary>
        Public Class RemovalState
            Public IsActive As Boolean
            Public Speed As Double
            Public SlowSpeed As Double
            Public BaseSpeed As Double
            Public Weight As Double
            Public Cells As New List(Of Cell)
            Public IsFullBoard As Boolean
            Public Score As Integer
            Public Continues As Boolean
        End Class
        ''' <summary>
        ''' ExplodeArea fills this. Removed is the matched line, Affected is the whole blast area,
        ''' and PowerCounts counts the stoppers in the area by Power.
        ''' </summary>
        Public Class ClearState
            Public IsActive As Boolean
            Public Removed As New List(Of Cell)
            Public Affected As New List(Of Cell)
            Public Particles As New List(Of Stats)
            Public PowerCounts(5) As Integer
            Public Frame As Integer
            Public Phase As Integer
            Public Age As Integer
            Public IsFinal As Boolean
        End Class
#End Region
    End Class
End Namespace

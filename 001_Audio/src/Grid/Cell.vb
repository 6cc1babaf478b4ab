Imports ImageHelpers
Namespace Grid

Public Class Cell


    ' public properties
    Public X As Integer                                 ' X coordinate of the node/square
    Public Y As Integer                                 ' Y coordinate of the node/square
    Public Kind As CellKinds.CellKind
    Public Color As Integer
    Public Depth As Integer
    Public OffsetX As Integer
    Public OffsetY As Integer
    Public ScreenX As Integer
    Public ScreenY As Integer
    Public Slot As Integer
    Public Level As Integer
    Public IsFlagged As Boolean
    Public Ratio As Double
    Public Power As Integer                             ' special tile's power, 0 to 5
    ''' <summary>
    ''' Every field starts at zero, False or Empty; callers set the position and contents.
    ''' </summary>
    Public Sub New()
    End Sub

    ' ==================================================================================
    ' ToPoint
    ' This function returns the position of the node in Point format
    ' 
    Public Function ToPoint() As Point
        Return New Point(X, Y)
    End Function


    ' ==================================================================================
    ' ManhattanDistance
    ' This function returns the manhattan distance from this node to the node passed in.
    '
    Public Function ManhattanDistance(ByVal node_Target As Cell) As Integer
        ' Example: from (1,2) to (4,0) the distance is 3 + 2 = 5. A Nothing target throws
        ' NullReferenceException.
        Return Math.Abs(X - node_Target.X) + Math.Abs(Y - node_Target.Y)
    End Function


    ' ==================================================================================
    ' SwapWith
    ' This sub swaps the contents of the current node with the one passed
    '
    Public Sub SwapWith(ByRef pn_other As Cell)
        ' X, Y, Depth, ScreenX and ScreenY are never passed to Swap, so they stay with this cell.
        ' Only its contents move to the other cell.
        ImageLoader.Swap(Of CellKinds.CellKind)(Kind, pn_other.Kind)
        ImageLoader.Swap(Of Integer)(Color, pn_other.Color)
        ImageLoader.Swap(Of Integer)(OffsetX, pn_other.OffsetX)
        ImageLoader.Swap(Of Integer)(OffsetY, pn_other.OffsetY)
        ImageLoader.Swap(Of Integer)(Slot, pn_other.Slot)
        ImageLoader.Swap(Of Integer)(Level, pn_other.Level)
        ImageLoader.Swap(Of Boolean)(IsFlagged, pn_other.IsFlagged)
        ImageLoader.Swap(Of Double)(Ratio, pn_other.Ratio)
        ImageLoader.Swap(Of Integer)(Power, pn_other.Power)
    End Sub
End Class
End Namespace

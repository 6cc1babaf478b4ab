' Holds fixed screen positions and sizes as read-only module values, set once by the module's
' shared constructor. RowListControl reads the row figures to place its table.
Namespace Geometry2
Module Layout

    ''' <summary>
    ''' NoRow is -1, below the zero-based indexes 0 to 2 named by the other three constants.
    ''' </summary>
    Public Const NoRow As Integer = -1
    Public Const FirstRow As Integer = 0
    Public Const SecondRow As Integer = 1
    Public Const ThirdRow As Integer = 2

    Public ReadOnly Metric01 As Integer
    Public ReadOnly BoardLeft As Integer
    Public ReadOnly BoardTop As Integer
    Public ReadOnly CellSize As Integer
    Public ReadOnly Metric05 As Integer
    Public ReadOnly Metric06 As Integer
    Public ReadOnly Metric07 As Integer
    Public ReadOnly Metric08 As Integer
    Public ReadOnly ScreenWidth As Integer
    Public ReadOnly ScreenHeight As Integer
    Public ReadOnly Metric11 As Integer
    Public ReadOnly Metric12 As Integer
    Public ReadOnly Metric13 As Integer
    Public ReadOnly Metric14 As Integer
    Public ReadOnly Metric15 As Integer
    Public ReadOnly Metric16 As Integer
    Public ReadOnly Metric17 As Integer
    Public ReadOnly Metric18 As Integer
    Public ReadOnly Metric19 As Integer
    Public ReadOnly Metric20 As Integer

    ''' <summary>
    ''' Row n, counted from zero, has its top at FirstRowTop + n * RowHeight, so the third row
    ''' starts at 160 + 2 * 36 = 232.
    ''' </summary>
    Public ReadOnly FirstRowTop As Integer
    Public ReadOnly NumberColumnX As Integer
    ''' <summary>
    ''' With 100 and 220 the name column spans x 100 to 320, ending before ValueColumnX at 330.
    ''' </summary>
    Public ReadOnly ClipLeft As Integer
    Public ReadOnly ClipWidth As Integer
    Public ReadOnly ValueColumnX As Integer
    Public ReadOnly RowHeight As Integer

    Public ReadOnly Bounds01 As Rectangle
    Public ReadOnly Bounds02 As Rectangle
    Public ReadOnly Bounds03 As Rectangle
    Public ReadOnly Bounds04 As Rectangle
    Public ReadOnly Bounds05 As Rectangle
    Public ReadOnly Bounds06 As Rectangle
    Public ReadOnly Bounds07 As Rectangle
    Public ReadOnly Bounds08 As Rectangle
    Public ReadOnly Bounds09 As Rectangle
    Public ReadOnly Bounds10 As Rectangle
    Public ReadOnly Bounds11 As Rectangle
    Public ReadOnly Bounds12 As Rectangle
    Public ReadOnly Bounds13 As Rectangle
    Public ReadOnly Bounds14 As Rectangle
    Public ReadOnly Bounds15 As Rectangle

    ''' <summary>
    ''' Figures for a 480 x 640 portrait screen: the eight-cell board of 56-pixel cells starts at
    ''' (16, 120), and the table rows start at 160, 36 pixels apart.
    ''' </summary>
    Sub New()
        ' ReadOnly module fields can be assigned only here, in the shared constructor, which runs
        ' once before the module is first used.
        BoardLeft = 16
        BoardTop = 120
        CellSize = 56
        ScreenWidth = 480
        ScreenHeight = 640
        FirstRowTop = 160
        NumberColumnX = 60
        ClipLeft = 100
        ClipWidth = 220
        ValueColumnX = 330
        RowHeight = 36
    End Sub


    ''' <summary>
    ''' Doubles every figure: (10, 20, 30, 40) becomes (20, 40, 60, 80).
    ''' </summary>
    Private Function ScaleRect(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As Rectangle
        ' Scaling each argument keeps the right edge doubled as well, since 2x + 2w = 2(x + w).
        Return New Rectangle(x * 2, y * 2, width * 2, height * 2)
    End Function

End Module
End Namespace

' Holds a pair of points, Start and End, as public fields set together by the constructor.
Namespace Geometry
Public Class Segment

    Public Start As Point = New Point
    Public [End] As Point = New Point

    Public Sub New(ByVal s As Point, ByVal d As Point)
        Start = s
        [End] = d
    End Sub


End Class
End Namespace

Namespace Spans

Public Class Span
    Public StartPos As Integer                          ' start node
    Public EndPos As Integer                            ' end node
    Public Distance As Integer                          ' Distance between the nodes 
    ''' <summary>
    ''' This form fixes Distance at 1; use the three-argument form for any other distance.
    ''' </summary>
    Public Sub New(ByVal nStartPos As Integer, ByVal nEndPos As Integer)
        StartPos = nStartPos
        EndPos = nEndPos
        Distance = 1         ' default to a distance of 1
    End Sub

    Public Sub New(ByVal nStartPos As Integer, ByVal nEndPos As Integer, ByVal nDistance As Integer)
        StartPos = nStartPos
        EndPos = nEndPos
        Distance = nDistance
    End Sub
End Class
End Namespace

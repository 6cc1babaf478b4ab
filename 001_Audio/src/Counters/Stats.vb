Namespace Counters

''' <summary>
''' Plain counters that start at zero; nothing in this class ever changes them.
''' </summary>
Public Class Stats
    Public FrameCount As Integer
    Public HitCount As Integer
    Public MissCount As Integer
    Public ErrorCount As Integer
End Class
End Namespace

Namespace Counters

''' <summary>
''' One particle of a blast: its place on screen and how far it flies, all zero until set.
''' </summary>
Public Class Stats
    Public X As Integer
    Public Y As Integer
    Public DeltaX As Integer
    Public DeltaY As Integer
End Class
End Namespace

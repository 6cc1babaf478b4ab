Namespace Effects

''' <summary>
''' One floating text: X and Y are its place on screen, Width and Height the measured size of
''' Text.
''' </summary>
Public Class Style
    Public Text As String
    Public ScaleX As Double
    Public ScaleY As Double
    Public Fill As Brush
    Public Top As Integer
    Public Width As Integer
    Public Height As Integer
    Public X As Integer
    Public Y As Integer
End Class
End Namespace

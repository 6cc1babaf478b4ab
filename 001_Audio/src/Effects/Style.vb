Namespace Effects

''' <summary>
''' One floating text: Order and Left are its screen x and y, Padding and BorderWidth the
''' measured width and height of Text.
''' </summary>
Public Class Style
    Public Text As String
    Public ScaleX As Double
    Public ScaleY As Double
    Public Fill As Brush
    Public Top As Integer
    Public Padding As Integer
    Public BorderWidth As Integer
    Public Order As Integer
    Public Left As Integer
End Class
End Namespace

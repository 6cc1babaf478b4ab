Namespace Shapes

''' <summary>
''' An outline that a spread starts from its detonator cell.
''' </summary>
Public Class ShapeOutline
    Public Start As Grid.Cell
End Class
End Namespace

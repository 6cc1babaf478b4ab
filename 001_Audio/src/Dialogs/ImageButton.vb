Namespace Dialogs
''' <summary>
''' A control that shows one image, and its pressed image while a mouse button is held on it,
''' then raises Paint so owners can draw over it.
''' </summary>
Public Class ImageButton
    Inherits Control

    Public NormalImage As Image
    Public PressedImage As Image
    Public IsPressed As Boolean

    ''' <summary>
    ''' Keeps both images and sizes the control to the first.
    ''' </summary>
    Public Sub SetImages(ByVal image As Image, ByVal pressedImage As Image)
        NormalImage = image
        Me.PressedImage = pressedImage
        Size = image.Size
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        IsPressed = True
        Invalidate()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        IsPressed = False
        Invalidate()
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(If(IsPressed, PressedImage, NormalImage), 0, 0)
        MyBase.OnPaint(e)
    End Sub

End Class
End Namespace

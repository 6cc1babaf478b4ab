' Draws the RecentPages table over an image button, one row per stored page: its one-based rank,
' its name and its score with separators, placed by the Geometry2.Layout figures.
Namespace Controls
Public Class RowListControl
    Inherits Dialogs.ImageButton

    Public Sub New()
        SetImages(ImageHelpers.ImageLoader.LoadScreenImage(StringDecoding.StringDecoder.DecodeBase64Unicode("aABpAGcAaABfAHMAYwBvAHIAZQBzAA==")), ImageHelpers.ImageLoader.LoadScreenImage(StringDecoding.StringDecoder.DecodeBase64Unicode("YgB1AHQAdABvAG4AXwBiAGEAYwBrAA==")))
    End Sub

    Private Sub RowListControl_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
        Dim rowTop As Integer

        rowTop = Geometry2.Layout.FirstRowTop

        Dim font As New Font(StringDecoding.StringDecoder.DecodeBase64Unicode("VABhAGgAbwBtAGEA"), 10, FontStyle.Bold)
        Dim brush As Brush = New SolidBrush(Color.FromArgb(23, 116, 253))

        Dim savedClip As Region = e.Graphics.Clip

        Dim index As Integer
        ' Each row sits RowHeight below the last; with the Layout figures, index 2 draws rank "3"
        ' at x 60, y 160 + 2 * 36 = 232.
        For index = 0 To PageStore.RecentPages.GetCount() - 1
            Dim rank As String = CStr(index + 1)
            e.Graphics.DrawString(rank, font, brush, Geometry2.Layout.NumberColumnX, rowTop)
            Dim rect As New Rectangle(Geometry2.Layout.ClipLeft, rowTop, Geometry2.Layout.ClipWidth, 100)
            ' The name is cut to a ClipWidth-wide box so it stops before the score column, and the
            ' saved clip is restored at once so the score is drawn uncut.
            e.Graphics.SetClip(rect)
            e.Graphics.DrawString(PageStore.RecentPages.GetPageName(index), font, brush, rect.Left, rect.Top)
            e.Graphics.Clip = savedClip
            Dim scoreText$ = ImageHelpers.ImageLoader.FormatWithSeparators(PageStore.RecentPages.GetPageScore(index))

            e.Graphics.DrawString(scoreText$, font, brush, Geometry2.Layout.ValueColumnX, rowTop)
            rowTop += Geometry2.Layout.RowHeight
        Next
        font.Dispose()
        brush.Dispose()
        savedClip.Dispose()
    End Sub
End Class
End Namespace

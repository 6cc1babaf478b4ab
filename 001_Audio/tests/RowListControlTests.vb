Imports Geometry2

Public Class RowListControlTests

    <Fact>
    Public Sub PaintsOneRowPerRecentPage()
        Configuration.ConfigStore.Load()
        ' The configuration must be loaded before the recent pages are counted; at least one page
        ' is needed for the row check to mean anything.
        Dim count As Integer = PageStore.RecentPages.GetCount()
        Assert.True(count > 0)
        Using list As New Controls.RowListControl, picture As New Bitmap(list.Width, list.Height)
            list.DrawToBitmap(picture, New Rectangle(0, 0, list.Width, list.Height))
            ' Every row up to the count holds text in the table's blue; the one after is blank.
            For row As Integer = 0 To count
                Dim top As Integer = Layout.FirstRowTop + row * Layout.RowHeight
                Dim hasText As Boolean = False
                For y As Integer = top To top + Layout.RowHeight - 1
                    For x As Integer = 0 To picture.Width - 1
                        Dim pixel As Color = picture.GetPixel(x, y)
                        ' A pixel counts as the table's blue when its red is below 100 and its
                        ' blue is above 200.
                        hasText = hasText OrElse (pixel.R < 100 AndAlso pixel.B > 200)
                    Next
                Next
                Assert.Equal(row < count, hasText)
            Next
        End Using
    End Sub

End Class

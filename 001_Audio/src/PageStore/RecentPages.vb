Namespace PageStore
''' <summary>
''' The high-score table, kept in Configuration.ConfigStore as one name and one score per index,
''' counted from index 0 up to the first missing name.
''' </summary>
Module RecentPages

    Public Function GetCount() As Integer
        Dim count As Integer = 0
        Do While Configuration.ConfigStore.GetString("PageName" & count, Nothing) IsNot Nothing
            count += 1
        Loop
        Return count
    End Function

    Public Function GetPageName(ByVal index As Integer) As String
        Return Configuration.ConfigStore.GetString("PageName" & index, "")
    End Function

    Public Function GetPageScore(ByVal index As Integer) As Integer
        Return Configuration.ConfigStore.GetInt("PageScore" & index, 0)
    End Function

End Module
End Namespace

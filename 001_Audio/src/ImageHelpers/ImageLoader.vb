Namespace ImageHelpers
''' <summary>
''' Finds the Resources folder beside the program and loads its files.
''' </summary>
Module ImageLoader

    ''' <summary>
    ''' Ends with the directory separator, since callers append file names directly.
    ''' </summary>
    Public Function GetResourcesPath() As String
        Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources") & System.IO.Path.DirectorySeparatorChar
    End Function

    Public Sub Swap(Of T)(ByRef first As T, ByRef second As T)
        Dim kept As T = first
        first = second
        second = kept
    End Sub

    Public Function LoadScreenImage(ByVal name As String) As Image
        Return New Bitmap(GetResourcesPath() & name)
    End Function

    ' 1234567 becomes 1,234,567 in the current culture.
    Public Function FormatWithSeparators(ByVal value As Integer) As String
        Return value.ToString("N0")
    End Function

End Module
End Namespace

' Keeps settings as text in a shared dictionary, loaded from and saved to a file in the resources
' folder as one key, separator, value line each. Load replaces the dictionary's content, and Save
' writes it all back. The typed getters and setters keep integers as their text and booleans as 0
' or 1, so a change lasts past the run only once Save is called.
Namespace Configuration
Module ConfigStore
    Dim values As Dictionary(Of String, String) = New Dictionary(Of String, String)

    
    Public Sub Load()
        Dim reader As System.IO.StreamReader
        values.Clear()
        Try
            Dim folder$ = ImageHelpers.ImageLoader.GetResourcesPath
            ' Any failure, such as a missing file, ends in the Catch with no settings, so every
            ' getter then returns its default.
            reader = New System.IO.StreamReader(folder & StringDecoding.StringDecoder.DecodeBase64Unicode("LwBhAHAAcABjAGYAZwAuAGQAYQB0AA=="))
            Dim line As String

            Do
                line = reader.ReadLine
                If Not line Is Nothing Then
                    If line.Length > 0 Then

                        Dim separatorIndex As Integer = line.IndexOf(StringDecoding.StringDecoder.DecodeBase64Unicode("PQA="))
                        If separatorIndex >= 0 Then
                            Dim key As String = line.Substring(0, separatorIndex).Trim
                            ' The line is split at the first separator, so a value may itself
                            ' contain the separator. Both parts are trimmed; lines with no
                            ' separator or an empty key are skipped, and a repeated key keeps its
                            ' last value.
                            Dim value$ = line.Substring(separatorIndex + StringDecoding.StringDecoder.DecodeBase64Unicode("PQA=").Length).Trim
                            If key.Length > 0 Then
                                values(key) = value
                            End If
                        End If
                    End If
                End If
            Loop Until line Is Nothing

            reader.Close()
        Catch ex As Exception
            values.Clear()
        End Try
    End Sub

    Public Sub Save()
        Dim folder$ = ImageHelpers.ImageLoader.GetResourcesPath
        ' The writer replaces the whole file; leading and trailing spaces in values are written
        ' but lost on the next Load, which trims them.
        Dim writer As System.IO.StreamWriter = New System.IO.StreamWriter(folder & StringDecoding.StringDecoder.DecodeBase64Unicode("LwBhAHAAcABjAGYAZwAuAGQAYQB0AA=="))
        Dim entries As Dictionary(Of String, String).Enumerator = values.GetEnumerator

        Do While entries.MoveNext
            writer.WriteLine(entries.Current.Key & StringDecoding.StringDecoder.DecodeBase64Unicode("PQA=") & entries.Current.Value)
        Loop

        writer.Close()
    End Sub

    Public Function GetBool(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        ' CInt(True) is -1 in Visual Basic, so a True default becomes -1 and still reads back as
        ' True through the non-zero test.
        Return GetInt(name, CInt(defaultValue)) <> 0
    End Function

    ' Returns the setting for name, or defaultValue if not found
    Public Function GetInt(ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim result As Integer

        If values.ContainsKey(name) Then
            Try
                ' CInt rounds fractional text to even, so "2.5" gives 2; text that is not a number
                ' throws and falls back to defaultValue.
                result = CInt(values.Item(name))
            Catch ex As Exception
                result = defaultValue
            End Try
        Else
            Return defaultValue
        End If

        Return result
    End Function

    Public Function GetString(ByVal name As String, ByVal defaultValue As String) As String
        If values.ContainsKey(name) Then
            Return values.Item(name)
        Else
            Return defaultValue
        End If
    End Function

    Public Sub SetBool(ByVal name As String, ByVal value As Boolean)
        If value Then
            SetInt(name, 1)
        Else
            SetInt(name, 0)
        End If
    End Sub

    Public Sub SetInt(ByVal name As String, ByVal value As Integer)
        values.Item(name) = CStr(value)
    End Sub

    Public Sub SetString(ByVal name As String, ByVal value As String)
        values.Item(name) = value
    End Sub

End Module
End Namespace

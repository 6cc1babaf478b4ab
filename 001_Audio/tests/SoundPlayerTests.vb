Imports Audio

Public Class SoundPlayerTests

    <Fact>
    Public Sub PlaysFilesAndStopsThroughPlaySound()
        Dim previousLog As String = Environment.GetEnvironmentVariable("COREDLL_LOG")
        Dim log As String = IO.Path.GetTempFileName()
        ' COREDLL_LOG is pointed at a fresh temp file before any sound call, so every call is
        ' written there, one line per call.
        Environment.SetEnvironmentVariable("COREDLL_LOG", log)
        SoundPlayer.Initialize()
        SoundPlayer.PlaySound(0)
        ' Slots 10 and 12 share one file.
        SoundPlayer.PlaySound(10, 1)
        SoundPlayer.PlaySound(12, 2)
        SoundPlayer.StopChannel(1)
        SoundPlayer.StopAll()
        Environment.SetEnvironmentVariable("COREDLL_LOG", previousLog)

        Dim lines() As String = IO.File.ReadAllLines(log)
        ' Three plays, then four stop lines from StopChannel(1) and StopAll together.
        Assert.Equal(7, lines.Length)
        Dim files As New List(Of String)
        For i As Integer = 0 To 2
            Assert.EndsWith(" 0x22011", lines(i))
            ' Each play line is the file path, a space and the flags; the path is the text before
            ' the last space.
            files.Add(lines(i).Substring(0, lines(i).LastIndexOf(" ")))
            Assert.True(IO.File.Exists(files(i)), files(i))
        Next
        Assert.NotEqual(files(0), files(1))
        ' Slot 0 plays its own file, while slots 10 and 12 give the same path.
        Assert.Equal(files(1), files(2))
        For i As Integer = 3 To 6
            Assert.Equal("<stop> 0x0", lines(i))
        Next
    End Sub

End Class

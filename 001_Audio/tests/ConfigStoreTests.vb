Imports Configuration

Public Class ConfigStoreTests

    <Fact>
    Public Sub SavedValuesLoadBack()
        ' The decoder's result is placed between "a" and "b", so the stored text must round-trip
        ' unchanged.
        Dim motto As String = "a" & StringDecoding.StringDecoder.DecodeBase64Unicode("PQA=") & "b"
        ConfigStore.Load()
        ConfigStore.SetString("Motto", motto)
        ConfigStore.SetInt("Best", 4321)
        ConfigStore.SetString("Level", "twelve")
        ConfigStore.SetBool("Sound", True)
        ConfigStore.SetBool("Music", False)
        ' Save, then Load, reads the values back from storage rather than from memory.
        ConfigStore.Save()
        ConfigStore.Load()

        Assert.Equal(motto, ConfigStore.GetString("Motto", ""))
        Assert.Equal(4321, ConfigStore.GetInt("Best", 0))
        ' "Level" holds text that is not a number, so GetInt falls back to the default of 7, the
        ' same as for a missing key.
        Assert.Equal(7, ConfigStore.GetInt("Level", 7))
        Assert.Equal(7, ConfigStore.GetInt("Missing", 7))
        Assert.True(ConfigStore.GetBool("Sound", False))
        Assert.False(ConfigStore.GetBool("Music", True))
    End Sub

End Class

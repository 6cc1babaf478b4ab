Namespace Screens
''' <summary>
''' The program's start: loads the settings and the sounds, runs the game screen, and when it
''' closes stops the sounds and saves the settings.
''' </summary>
Module Startup

    Sub Main()
        Configuration.ConfigStore.Load()
        Audio.SoundPlayer.Initialize()
        Application.Run(New GameScreen)
        Audio.SoundPlayer.StopAll()
        Configuration.ConfigStore.Save()
    End Sub

End Module
End Namespace

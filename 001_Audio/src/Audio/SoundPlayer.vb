' Loads a fixed table of sound files into memory once and plays them through a small pool of
' speaker objects. Initialize must run first: it opens three speakers and fills one Sound per
' slot, asking GetSoundFile for each slot's file name and joining it to the resources path.
' PlaySound, StopChannel and StopAll then index the shared speaker and sound arrays directly by
' slot and channel number, with no range checks of their own.
Imports hssNET
Imports ImageHelpers
Imports StringDecoding

Namespace Audio
Module SoundPlayer

#Region "Constants"
    ''' <summary>
    ''' Slot numbers are indices into m_sounds and also the cases GetSoundFile maps to file names,
    ''' so a slot's number and its case must stay in step.
    ''' </summary>
    Public Const SoundSlot0 As Integer = 0
    Public Const SoundSlot1 As Integer = 1
    Public Const SoundSlot2 As Integer = 2
    Public Const SoundSlot3 As Integer = 3
    Public Const SoundSlot4 As Integer = 4
    Public Const SoundSlot5 As Integer = 5
    Public Const SoundSlot6 As Integer = 6
    Public Const SoundSlot7 As Integer = 7
    Public Const SoundSlot8 As Integer = 8
    Public Const SoundSlot9 As Integer = 9
    Public Const SoundSlot10 As Integer = 10
    Public Const SoundSlot11 As Integer = 11
    Public Const SoundSlot12 As Integer = 12
    Public Const SoundSlot13 As Integer = 13
    Public Const SoundSlot14 As Integer = 14
    Public Const SoundSlot15 As Integer = 15
    Public Const SoundSlot16 As Integer = 16
    Public Const SoundSlot17 As Integer = 17
    Public Const SoundSlot18 As Integer = 18
    Public Const SoundSlot19 As Integer = 19
    Public Const SoundSlot20 As Integer = 20
    Public Const SoundSlot21 As Integer = 21
    Public Const SoundSlot22 As Integer = 22
    Public Const SoundSlot23 As Integer = 23
    ''' <summary>
    ''' Sizes m_sounds as one more than the last slot, so a new slot needs this count raised and a
    ''' matching case in GetSoundFile.
    ''' </summary>
    Public Const SoundSlotCount As Integer = 24
#End Region

#Region "Constants"
    ''' <summary>
    ''' Values passed as nSpeaker, used directly as indices into m_speakers.
    ''' </summary>
    Public Const Channel0 As Integer = 0
    Public Const Channel1 As Integer = 1
    Public Const Channel2 As Integer = 2
    Public Const Channel3 As Integer = 3
#End Region

    ' Declare our three speaker objects
    Private m_speakers(2) As Speaker
    ' Declare our array for all our sounds to be loaded into
    Private m_sounds(SoundSlotCount - 1) As Sound

    ''' <summary>
    ''' Fills both module arrays; until it runs every entry is Nothing, and any play or stop call
    ''' fails with a null reference.
    ''' </summary>
    Public Sub Initialize()
        ' In this sub we will load all our sounds from files into our sound object array
        ' when the game begins ....

        ' First get the path to the resources
        Dim stPath As String = ImageLoader.GetResourcesPath()
        Dim nCount As Integer

        ' Create the 3 speakers 
        For nCount = 0 To 2
            m_speakers(nCount) = New Speaker()
            ' Each speaker is opened with the same settings right after it is created, before any
            ' sound can be played on it.
            m_speakers(nCount).open(22050, 16, False, 0, 8)
        Next nCount


        ' Runs up to SoundSlot23, the last index of m_sounds, so each slot gets exactly one Sound
        ' and GetSoundFile always hits a case.
        For nCount = 0 To SoundSlot23
            ' Get the sound name from our funciton
            Dim stSound As String = GetSoundFile(nCount)

            ' Create a new sound object for this cell
            m_sounds(nCount) = New Sound
            ' The full path is the resources path, then a fixed decoded string, then the slot's
            ' file name.
            m_sounds(nCount).load(stPath & StringDecoder.DecodeBase64Unicode("LwA=") & stSound, 1)
        Next nCount
    End Sub


    ' ==================================================================================
    ' GetSoundFile
    ' This function returns the filename of the sound that is passed
    ' 
    Private Function GetSoundFile(ByVal nSoundID As Integer) As String
        ' Starts as vbNullString, so an ID with no matching case, such as 24 or -1, returns a null
        ' string rather than a name.
        Dim stSound As String
        stSound = vbNullString

        Select Case nSoundID
            Case SoundSlot0 : stSound = StringDecoder.DecodeBase64Unicode("YwBsAGkAYwBrAC4AdwBhAHYA")
            Case SoundSlot1 : stSound = StringDecoder.DecodeBase64Unicode("ZABlAHMAdAByAHUAYwB0AC4AdwBhAHYA")
            Case SoundSlot2 : stSound = StringDecoder.DecodeBase64Unicode("ZAByAG8AcAAuAHcAYQB2AA==")
            Case SoundSlot3 : stSound = StringDecoder.DecodeBase64Unicode("ZQB4AGMAZQBsAGwAZQBuAHQALgB3AGEAdgA=")
            Case SoundSlot4 : stSound = StringDecoder.DecodeBase64Unicode("ZQB4AHAAbABvAHMAaQBvAG4ALgB3AGEAdgA=")
            Case SoundSlot5 : stSound = StringDecoder.DecodeBase64Unicode("ZwBvAC4AdwBhAHYA")
            Case SoundSlot6 : stSound = StringDecoder.DecodeBase64Unicode("ZwBvAG8AZAAuAHcAYQB2AA==")
            Case SoundSlot7 : stSound = StringDecoder.DecodeBase64Unicode("aQBuAGMAcgBlAGQAaQBiAGwAZQAuAHcAYQB2AA==")
            Case SoundSlot8 : stSound = StringDecoder.DecodeBase64Unicode("bABlAHYAZQBsAGQAbwBuAGUALgB3AGEAdgA=")
            Case SoundSlot9 : stSound = StringDecoder.DecodeBase64Unicode("bQBhAGcAaQBjADQALgB3AGEAdgA=")
            ' Slots 10, 12 and 13 pass the identical encoded string, so those three slots load the
            ' same file into three separate Sound objects.
            Case SoundSlot10 : stSound = StringDecoder.DecodeBase64Unicode("bQBhAGcAaQBjADUALgB3AGEAdgA=")
            Case SoundSlot11 : stSound = StringDecoder.DecodeBase64Unicode("bgBvAG0AbwB2AGUALgB3AGEAdgA=")
            Case SoundSlot12 : stSound = StringDecoder.DecodeBase64Unicode("bQBhAGcAaQBjADUALgB3AGEAdgA=")
            Case SoundSlot13 : stSound = StringDecoder.DecodeBase64Unicode("bQBhAGcAaQBjADUALgB3AGEAdgA=")
            Case SoundSlot14 : stSound = StringDecoder.DecodeBase64Unicode("agBhAGMAawBwAG8AdAAuAHcAYQB2AA==")
            Case SoundSlot15 : stSound = StringDecoder.DecodeBase64Unicode("ZwBhAG0AZQBvAHYAZQByAC4AdwBhAHYA")
            Case SoundSlot16 : stSound = StringDecoder.DecodeBase64Unicode("bQB5AHMAdABlAHIAeQAuAHcAYQB2AA==")
            Case SoundSlot17 : stSound = StringDecoder.DecodeBase64Unicode("bABhAG4AZABlAGQAMQAuAHcAYQB2AA==")
            Case SoundSlot18 : stSound = StringDecoder.DecodeBase64Unicode("bABhAG4AZABlAGQAMgAuAHcAYQB2AA==")
            Case SoundSlot19 : stSound = StringDecoder.DecodeBase64Unicode("bABhAG4AZABlAGQAMwAuAHcAYQB2AA==")
            Case SoundSlot20 : stSound = StringDecoder.DecodeBase64Unicode("bABhAG4AZABlAGQANAAuAHcAYQB2AA==")
            Case SoundSlot21 : stSound = StringDecoder.DecodeBase64Unicode("UAB1AGwAbABTAGwAbwB0AC4AdwBhAHYA")
            Case SoundSlot22 : stSound = StringDecoder.DecodeBase64Unicode("dABpAGMAawB0AG8AYwBrAC4AdwBhAHYA")
            Case SoundSlot23 : stSound = StringDecoder.DecodeBase64Unicode("cwBjAGgAbwBvAGwAYgBlAGwAbAAuAHcAYQB2AA==")
        End Select

        ' Return 
        Return stSound
    End Function

    ''' <summary>
    ''' Without a channel, the sound goes to speaker 0; both arguments index the arrays directly, so
    ''' values outside the filled ranges raise an index error.
    ''' </summary>
    Public Sub PlaySound(ByVal nSound As Integer, Optional ByVal nSpeaker As Integer = Channel0)
        ' This sub will start a sound playing
        m_speakers(nSpeaker).playSound(m_sounds(nSound))
    End Sub

    ''' <summary>
    ''' Halts only the given speaker; sounds on the others keep playing.
    ''' </summary>
    Public Sub StopChannel(ByVal nSpeaker As Integer)
        ' Stop all the sounds on this speaker
        m_speakers(nSpeaker).stopSounds()
    End Sub

    Public Sub StopAll()
        Dim nSpeaker As Integer

        ' Stop all the sounds
        For nSpeaker = 0 To 2
            ' The upper bound of 2 matches the three speakers created in Initialize, so each one
            ' is stopped in turn.
            m_speakers(nSpeaker).stopSounds()
        Next nSpeaker
    End Sub

End Module
End Namespace

Imports System.IO
Imports System.Threading

' Job 16: NIBSoundPlayer on both back ends (NAudio, and MCI when the .ini says bUseNaudio=0), and
' TSmoothSoundChange, on WAV files that the tests write.
Public Class SoundTests
    Inherits GameTest

    ' A mono 16-bit PCM WAV file at 8000 Hz of the given length, every sample at half scale.
    Private Function WriteWav(ByVal name As String, ByVal ms As Integer) As String
        ' There are 8000 samples per second, so 1000 ms gives 8000 samples and 16000 data bytes.
        Dim samples As Integer = 8000 * ms \ 1000
        Using w As New BinaryWriter(File.Create(name))
            ' The RIFF size counts the bytes after it: 36 for WAVE, the fmt chunk and the data
            ' header, plus the samples.
            w.Write("RIFF".ToCharArray()) : w.Write(36 + samples * 2) : w.Write("WAVEfmt ".ToCharArray())
            ' The 16-byte fmt chunk gives PCM, one channel, 8000 Hz, 16000 bytes a second and
            ' 2-byte frames of 16 bits.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write("data".ToCharArray()) : w.Write(samples * 2)
            For i As Integer = 1 To samples
                w.Write(CShort(16384))
            Next
        End Using
        ' The full path is returned so the player gets an absolute file name.
        Return Path.GetFullPath(name)
    End Function

    Private Function NewPlayer(ByVal useNaudio As String, ByVal sAlias As String, Optional ByVal ms As Integer = 1000) As SomeNativeCalls.NIBSoundPlayer
        ' App.ini is written before the player is built, so its bUseNaudio choice is in place when
        ' the player reads it.
        File.WriteAllText(Path.Combine("Scripts", "App.ini"), "[general]" & vbLf & "bUseNaudio=" & useNaudio & vbLf)
        Return New SomeNativeCalls.NIBSoundPlayer(WriteWav(sAlias & ".wav", ms), sAlias)
    End Function

    <Theory, InlineData("1"), InlineData("0")>
    Public Sub PlayAdvancesThePositionAndPauseHoldsIt(ByVal useNaudio As String)
        Dim player As SomeNativeCalls.NIBSoundPlayer = NewPlayer(useNaudio, "play" & useNaudio)
        ' The length is reported in milliseconds.
        Assert.Equal(1000, player.lenght)
        player.play()
        Thread.Sleep(200)
        player.pauseSound()
        Dim paused As Integer = player.getPosition()
        ' The paused position is accepted anywhere from 100 to 400, since the sleep times are only
        ' approximate.
        Assert.InRange(paused, 100, 400)
        Thread.Sleep(100)
        ' A paused player's position does not move.
        Assert.Equal(paused, player.getPosition())
        player.resumeSound()
        Thread.Sleep(150)
        ' After resuming, the position moves on by more than 50 ms within 150 ms.
        Assert.True(player.getPosition() > paused + 50)
        player.stopSound()
        ' delete frees the player, and the MCI alias test shows that an alias stays taken until
        ' this is done.
        player.delete()
    End Sub

    <Fact>
    Public Sub AMissingFileThrows()
        ' A missing file makes the constructor throw.
        Assert.ThrowsAny(Of Exception)(Function() New SomeNativeCalls.NIBSoundPlayer("missing.wav", "missing"))
    End Sub

    <Theory, InlineData("1"), InlineData("0")>
    Public Sub SeekMovesThePositionAndStopHoldsIt(ByVal useNaudio As String)
        Dim player As SomeNativeCalls.NIBSoundPlayer = NewPlayer(useNaudio, "seek" & useNaudio)
        ' Seeking moves the position before anything plays.
        player.seek(600)
        Assert.InRange(player.getPosition(), 599, 601)
        ' play(False) continues from the sought position, so 100 ms later it lies between 650 and
        ' 900.
        player.play(False)
        Thread.Sleep(100)
        player.stopSound()
        Dim stopped As Integer = player.getPosition()
        Assert.InRange(stopped, 650, 900)
        Thread.Sleep(100)
        ' A stopped player keeps its position.
        Assert.Equal(stopped, player.getPosition())
        player.delete()
    End Sub

    <Theory, InlineData("1"), InlineData("0")>
    Public Sub LoopTickStartsALoopingSoundAgainAtItsEnd(ByVal useNaudio As String)
        Dim once As SomeNativeCalls.NIBSoundPlayer = NewPlayer(useNaudio, "once" & useNaudio, 200)
        Dim looping As SomeNativeCalls.NIBSoundPlayer = NewPlayer(useNaudio, "loop" & useNaudio, 200)
        once.play()
        looping.playLooping()
        ' 350 ms is well past the end of both 200 ms sounds.
        Thread.Sleep(350)
        once.loopTick()
        looping.loopTick()
        ' The sound played once stays at its end, 200.
        Assert.Equal(200, once.getPosition())
        Thread.Sleep(50)
        ' loopTick started the looping sound again, and 50 ms later it is early in its second
        ' pass.
        Assert.InRange(looping.getPosition(), 1, 150)
        once.delete()
        looping.delete()
    End Sub

    <Fact>
    Public Sub MciRefusesAnAliasInUseUntilItsPlayerIsDeleted()
        Dim first As SomeNativeCalls.NIBSoundPlayer = NewPlayer("0", "twice")
        ' Under MCI, a second player whose alias is still in use gets no length and does not play.
        Dim second As New SomeNativeCalls.NIBSoundPlayer("twice.wav", "twice")
        Assert.Equal(0, second.lenght)
        second.play()
        Thread.Sleep(50)
        Assert.Equal(0, second.getPosition())
        first.delete()
        ' Once the first player is deleted, the alias can be used again.
        Assert.Equal(1000, New SomeNativeCalls.NIBSoundPlayer("twice.wav", "twice").lenght)
    End Sub

    <Fact>
    Public Sub TheIniVolumeReachesTheNAudioPlayerAndABadOneIsReset()
        ' NAudioVolume=loud is not a number.
        File.WriteAllText(Path.Combine("Scripts", "App.ini"), "[general]" & vbLf & "bUseNaudio=1" & vbLf & "NAudioVolume=loud" & vbLf)
        Dim player As New SomeNativeCalls.NIBSoundPlayer(WriteWav("volume.wav", 1000), "volume")
        ' The bad volume is replaced in the file by 1.5.
        Assert.Contains("NAudioVolume=1.5", File.ReadAllText(Path.Combine("Scripts", "App.ini")))
        NAudio.Wave.WaveOutEvent.Peak = 0
        player.play()
        Thread.Sleep(150)
        player.stopSound()
        ' Half-scale samples of 0.5 played at a volume of 1.5 peak at 0.75.
        Assert.Equal(0.75, NAudio.Wave.WaveOutEvent.Peak, 3)
    End Sub

    <Fact>
    Public Sub SmoothSoundChangeSwitchesPlayersNearTheEnd()
        File.WriteAllText(Path.Combine("Scripts", "App.ini"), "[general]" & vbLf & "bUseNaudio=1" & vbLf)
        ' The two aliases give two players that the smooth change switches between.
        Dim smooth As New SomeNativeCalls.TSmoothSoundChange(WriteWav("smooth.wav", 300), "", "smooth1", "smooth2")
        Dim first As SomeNativeCalls.NIBSoundPlayer = smooth.actualPlayer
        smooth.playLooping()
        ' Early in the 300 ms sound, more than 100 ms before its end, no switch happens.
        smooth.loopTick(100)
        Assert.Same(first, smooth.actualPlayer)
        Thread.Sleep(250)
        ' Past 250 ms the end is within 100 ms, so the players switch: the first becomes oldPlayer
        ' and a new one starts.
        smooth.loopTick(100)
        Assert.Same(first, smooth.oldPlayer)
        Thread.Sleep(100)
        ' The new player started from the beginning and has played for about 100 ms.
        Assert.InRange(smooth.actualPlayer.getPosition(), 50, 250)
        ' stopAll ends looping and puts both players back to position 0, unlike stopSound, which
        ' keeps the position.
        smooth.stopAll()
        Assert.False(smooth.looping)
        Assert.Equal(0, first.getPosition())
        Assert.Equal(0, smooth.actualPlayer.getPosition())
    End Sub
End Class

Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

' Plays a WAV file through NAudio for NIBSoundPlayer. Lengths and positions are in milliseconds; the
' volume scales the samples, so a volume above 1 amplifies.
Public Class NAudioPlayer
    Private reader As WaveFileReader
    Private volumeProvider As VolumeSampleProvider
    Private waveOut As New WaveOutEvent
    Public length As Integer

    Sub New(ByVal sFile As String)
        reader = New WaveFileReader(sFile)
        volumeProvider = New VolumeSampleProvider(reader.ToSampleProvider())
        waveOut.Init(New SampleToWaveProvider(volumeProvider))
        length = reader.TotalTime.TotalMilliseconds
    End Sub

    Sub setVolume(ByVal volume As Double)
        volumeProvider.Volume = volume
    End Sub

    Sub play(ByVal bFromBeginning As Boolean)
        If bFromBeginning Then reader.CurrentTime = TimeSpan.Zero
        waveOut.Play()
    End Sub

    Function getPosition() As Integer
        Return reader.CurrentTime.TotalMilliseconds
    End Function

    Sub seek(ByVal iPosition As Integer)
        reader.CurrentTime = TimeSpan.FromMilliseconds(iPosition)
    End Sub

    Sub pausePlay()
        waveOut.Pause()
    End Sub

    Sub stopPlay()
        waveOut.Stop()
    End Sub
End Class

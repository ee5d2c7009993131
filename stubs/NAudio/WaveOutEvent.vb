' Stand-in for NAudio's WaveOutEvent, whose real one plays through Windows' audio device. Nothing is
' heard: while playing, a thread pulls the provider at its format's real-time rate, so the source's
' position advances, and it stops at the end. Pause and Stop hold it where it is. Peak keeps the
' loudest sample that any device pulled (32-bit float output), for a caller to read or reset.
Imports System.Threading

Namespace NAudio.Wave

    Public Class WaveOutEvent
        Public Shared Peak As Single
        Private provider As IWaveProvider
        Private playing As Boolean
        Private worker As Thread

        Public Sub Init(ByVal waveProvider As IWaveProvider)
            provider = waveProvider
        End Sub

        Public Sub Play()
            playing = True
            If worker Is Nothing OrElse Not worker.IsAlive Then
                worker = New Thread(AddressOf Pull) With {.IsBackground = True}
                worker.Start()
            End If
        End Sub

        Public Sub Pause()
            playing = False
        End Sub

        Public Sub [Stop]()
            playing = False
        End Sub

        Private Sub Pull()
            Dim format As WaveFormat = provider.WaveFormat
            Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            Dim pulled As Long = 0
            While playing
                Dim due As Long = clock.ElapsedMilliseconds * format.AverageBytesPerSecond \ 1000
                Dim count As Integer = CInt(Math.Min(due - pulled, format.AverageBytesPerSecond)) \ format.BlockAlign * format.BlockAlign
                If count > 0 Then
                    Dim buffer(count - 1) As Byte
                    Dim read As Integer = provider.Read(buffer, 0, count)
                    If read = 0 Then playing = False
                    pulled += count
                    If format.Encoding = WaveFormatEncoding.IeeeFloat Then
                        For i As Integer = 0 To read - 4 Step 4
                            Peak = Math.Max(Peak, Math.Abs(BitConverter.ToSingle(buffer, i)))
                        Next
                    End If
                End If
                Thread.Sleep(5)
            End While
        End Sub
    End Class

End Namespace

' Stand-in for NAudio's WaveOutEvent, whose real one plays through Windows' audio device. Nothing is
' heard: while playing, a thread pulls the provider at its format's real-time rate, so the source's
' position advances, and it stops at the end. Pause and Stop hold it where it is. Peak keeps the
' loudest sample that any device pulled (32-bit float output), for a caller to read or reset.
Imports System.Threading

Namespace NAudio.Wave

    Public Class WaveOutEvent
        Public Shared Peak As Single
        Private provider As IWaveProvider
        Private ReadOnly clock As New Diagnostics.Stopwatch
        Private pulled As Long
        Private worker As Thread

        Public Sub Init(ByVal waveProvider As IWaveProvider)
            provider = waveProvider
        End Sub

        Public Sub Play()
            SyncLock clock
                clock.Start()
                If worker Is Nothing Then
                    worker = New Thread(AddressOf Pull) With {.IsBackground = True}
                    worker.Start()
                End If
            End SyncLock
        End Sub

        Public Sub Pause()
            clock.Stop()
        End Sub

        Public Sub [Stop]()
            clock.Stop()
        End Sub

        ' Pulls what the clock says is due, until the clock stops or the provider ends.
        Private Sub Pull()
            Dim format As WaveFormat = provider.WaveFormat
            Do
                SyncLock clock
                    If Not clock.IsRunning Then worker = Nothing : Return
                End SyncLock
                Dim count As Integer = (CInt(clock.ElapsedMilliseconds * format.AverageBytesPerSecond \ 1000 - pulled) \ format.BlockAlign) * format.BlockAlign
                If count > 0 Then
                    Dim buffer(count - 1) As Byte
                    Dim read As Integer = provider.Read(buffer, 0, count)
                    If read = 0 Then clock.Stop()
                    pulled += count
                    If format.Encoding = WaveFormatEncoding.IeeeFloat Then
                        For i As Integer = 0 To read - 4 Step 4
                            Peak = Math.Max(Peak, Math.Abs(BitConverter.ToSingle(buffer, i)))
                        Next
                    End If
                End If
                Thread.Sleep(5)
            Loop
        End Sub
    End Class

End Namespace

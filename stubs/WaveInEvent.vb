' Stand-in for NAudio's WaveInEvent (winmm capture): capture device DeviceNumber is a WAV file in
' <device folder>/in. Started, it delivers the file in real time, in blocks of about 100 ms, in
' the WaveFormat the caller set, on a background thread, and starts the file again when it ends.
Namespace NAudio.Wave
    Public Class WaveInEvent
        Implements IDisposable

        Private ReadOnly _stop As New ManualResetEvent(False)
        Private _thread As Thread

        Public Property WaveFormat As WaveFormat = New WaveFormat(8000, 16, 1)
        Public Property DeviceNumber As Integer

        Public Event DataAvailable As EventHandler(Of WaveInEventArgs)

        Public Sub StartRecording()
            If _thread IsNot Nothing Then Throw New InvalidOperationException("Already recording")
            Dim file As String = AudioDevices.FileAt("in", Math.Max(0, DeviceNumber))
            Dim reader As New WaveFileReader(file)
            Dim format As WaveFormat = WaveFormat
            _thread = New Thread(Sub() Capture(reader, format)) With {.IsBackground = True, .Name = "capture " & Path.GetFileName(file)}
            _thread.Start()
        End Sub

        Private Sub Capture(reader As WaveFileReader, format As WaveFormat)
            Try
                Using reader
                    Dim converter As New MediaFoundationResampler(reader, format)
                    Dim blockBytes As Integer = Math.Max(1, format.AverageBytesPerSecond \ 10 \ format.BlockAlign) * format.BlockAlign
                    Dim clock As Stopwatch = Stopwatch.StartNew()
                    Dim recorded As Long = 0
                    Do
                        Dim buffer(blockBytes - 1) As Byte
                        Dim filled As Integer = converter.Read(buffer, 0, blockBytes)
                        If filled < blockBytes Then
                            reader.Position = 0 ' the file has ended: it starts again
                            converter.Read(buffer, filled, blockBytes - filled) ' an empty file leaves silence
                        End If
                        ' A block is handed on once its 100 ms have passed, paced by the clock.
                        recorded += blockBytes
                        Dim wait As Long = recorded * 1000 \ format.AverageBytesPerSecond - clock.ElapsedMilliseconds
                        If _stop.WaitOne(CInt(Math.Max(0, wait))) Then Exit Do
                        RaiseEvent DataAvailable(Me, New WaveInEventArgs(buffer, blockBytes))
                    Loop
                End Using
            Catch ex As Exception
                Console.Error.WriteLine("WaveInEvent stand-in: capture stopped: " & ex.ToString())
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _stop.Set()
            If _thread IsNot Nothing AndAlso _thread IsNot Thread.CurrentThread Then _thread.Join(2000)
        End Sub
    End Class
End Namespace

' Stand-in for a sound card's output, shared by the WaveOutEvent and WasapiOut stand-ins: a
' background thread reads the provider in real time, in blocks of about 100 ms, and writes what
' it plays to the device's file as WAV (flushed after each block, so the header stays current).
Namespace NAudio.Wave
    Friend NotInheritable Class DevicePlayback
        Implements IDisposable

        Private ReadOnly _file As String
        Private ReadOnly _source As IWaveProvider
        Private ReadOnly _stopped As Action(Of Exception)
        Private ReadOnly _stop As New ManualResetEvent(False)
        Private _thread As Thread

        Public Sub New(file As String, source As IWaveProvider, stopped As Action(Of Exception))
            _file = file
            _source = source
            _stopped = stopped
        End Sub

        Public Sub Play()
            If _thread IsNot Nothing Then Return
            _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "playback " & Path.GetFileName(_file)}
            _thread.Start()
        End Sub

        Private Sub Run()
            Dim failure As Exception = Nothing
            Try
                Dim format As WaveFormat = _source.WaveFormat
                Dim blockBytes As Integer = Math.Max(1, format.AverageBytesPerSecond \ 10 \ format.BlockAlign) * format.BlockAlign
                Dim buffer(blockBytes - 1) As Byte
                ' FileShare.Read lets a reader measure the file while it is being written.
                Using stream As New FileStream(_file, FileMode.Create, FileAccess.Write, FileShare.ReadWrite),
                      writer As New WaveFileWriter(stream, format)
                    Dim clock As Stopwatch = Stopwatch.StartNew()
                    Dim played As Long = 0
                    Do Until _stop.WaitOne(0)
                        Dim n As Integer = _source.Read(buffer, 0, blockBytes)
                        If n <= 0 Then Exit Do ' the provider has ended: playback stops
                        writer.Write(buffer, 0, n)
                        writer.Flush()
                        played += n
                        ' Stay at real time: wait until the clock has caught up with what was played.
                        Dim ahead As Long = played * 1000 \ format.AverageBytesPerSecond - clock.ElapsedMilliseconds
                        If ahead > 0 AndAlso _stop.WaitOne(CInt(ahead)) Then Exit Do
                    Loop
                End Using
            Catch ex As Exception
                failure = ex
            End Try
            If _stopped IsNot Nothing Then _stopped(failure)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _stop.Set()
            If _thread IsNot Nothing AndAlso _thread IsNot Thread.CurrentThread Then _thread.Join(2000)
        End Sub
    End Class
End Namespace

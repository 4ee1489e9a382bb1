' Stand-in for NAudio's WaveOutEvent (winmm playback): plays to the file of playback device
' DeviceNumber in the device folder (see AudioDevices), through DevicePlayback.
Namespace NAudio.Wave
    Public Class WaveOutEvent
        Implements IDisposable

        Private _playback As DevicePlayback

        Public Property DeviceNumber As Integer

        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)

        Public Sub Init(waveProvider As IWaveProvider)
            _playback?.Dispose()
            _playback = New DevicePlayback(AudioDevices.FileAt("out", Math.Max(0, DeviceNumber)), waveProvider,
                                           Sub(ex) RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(ex)))
        End Sub

        Public Sub Play()
            If _playback Is Nothing Then Throw New InvalidOperationException("Init must be called before Play")
            _playback.Play()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _playback?.Dispose()
        End Sub
    End Class
End Namespace

' Stand-in for NAudio's WasapiOut (WASAPI playback): plays to the file of the render device it is
' given (an out/ file in the device folder), through DevicePlayback. Share mode, event sync and
' latency are accepted and have no effect.
Namespace NAudio.Wave
    Public Class WasapiOut
        Implements IDisposable

        Private ReadOnly _device As CoreAudioApi.MMDevice
        Private _playback As DevicePlayback

        Public Sub New(device As CoreAudioApi.MMDevice, shareMode As CoreAudioApi.AudioClientShareMode, useEventSync As Boolean, latency As Integer)
            _device = device
        End Sub

        Public Sub Init(waveProvider As IWaveProvider)
            _playback?.Dispose()
            _playback = New DevicePlayback(_device.FilePath, waveProvider, Nothing)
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

' Stand-in for NAudio's WaveIn device list (winmm waveInGetNumDevs/waveInGetDevCaps): the capture
' devices are the WAV files in <device folder>/in (see AudioDevices).
Namespace NAudio.Wave
    Public NotInheritable Class WaveIn
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DeviceCount As Integer
            Get
                Return AudioDevices.Files("in").Count
            End Get
        End Property

        Public Shared Function GetCapabilities(devNumber As Integer) As WaveInCapabilities
            Return New WaveInCapabilities(AudioDevices.NameAt("in", devNumber))
        End Function
    End Class

    ' Stand-in for NAudio's WaveInCapabilities: only the device's name.
    Public Structure WaveInCapabilities
        Public ReadOnly Property ProductName As String

        Friend Sub New(name As String)
            ProductName = name
        End Sub
    End Structure
End Namespace

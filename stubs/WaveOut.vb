' Stand-in for NAudio's WaveOut device list (winmm waveOutGetNumDevs/waveOutGetDevCaps): the playback
' devices are the files in <device folder>/out (see AudioDevices).
Namespace NAudio.Wave
    Public NotInheritable Class WaveOut
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DeviceCount As Integer
            Get
                Return AudioDevices.Files("out").Count
            End Get
        End Property

        Public Shared Function GetCapabilities(devNumber As Integer) As WaveOutCapabilities
            Return New WaveOutCapabilities(AudioDevices.NameAt("out", devNumber))
        End Function
    End Class

    ' Stand-in for NAudio's WaveOutCapabilities: only the device's name.
    Public Structure WaveOutCapabilities
        Public ReadOnly Property ProductName As String

        Friend Sub New(name As String)
            ProductName = name
        End Sub
    End Structure
End Namespace

' Stand-in for NAudio's MMDeviceEnumerator (WASAPI endpoint enumeration over COM): the render
' devices are the playback files in <device folder>/out, the capture devices the WAV files in
' <device folder>/in (see NAudio.Wave.AudioDevices), in name order.
Namespace NAudio.CoreAudioApi
    Public Class MMDeviceEnumerator
        Public Function EnumerateAudioEndPoints(dataFlow As DataFlow, dwStateMask As DeviceState) As IEnumerable(Of MMDevice)
            Dim devices As New List(Of MMDevice)
            If (dwStateMask And DeviceState.Active) = 0 Then Return devices ' every device here is active
            If dataFlow <> DataFlow.Capture Then devices.AddRange(NAudio.Wave.AudioDevices.Files("out").Select(Function(f) New MMDevice(f)))
            If dataFlow <> DataFlow.Render Then devices.AddRange(NAudio.Wave.AudioDevices.Files("in").Select(Function(f) New MMDevice(f)))
            Return devices
        End Function
    End Class

    ' Stand-in for NAudio's DataFlow.
    Public Enum DataFlow
        Render
        Capture
        All
    End Enum

    ' Stand-in for NAudio's DeviceState (flags).
    <Flags>
    Public Enum DeviceState
        Active = 1
        Disabled = 2
        NotPresent = 4
        Unplugged = 8
        All = 15
    End Enum

    ' Stand-in for NAudio's AudioClientShareMode.
    Public Enum AudioClientShareMode
        [Shared]
        Exclusive
    End Enum
End Namespace

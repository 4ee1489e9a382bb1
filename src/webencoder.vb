Imports NAudio.Lame
Imports NAudio.Wave

''' <summary>
''' The MP3 stream encoder of a unit's input and output. The project holds no streaming server and
''' no code reads an encoder's output, so the blocks handed in are not encoded or kept.
''' </summary>
Public Class webencoder
    Public ReadOnly format As WaveFormat
    Public ReadOnly preset As LAMEPreset
    Public ReadOnly bitrate As Integer

    Public Sub New(format As WaveFormat, preset As LAMEPreset, bitrate As Integer)
        Me.format = format
        Me.preset = preset
        Me.bitrate = bitrate
    End Sub

    Public Sub AddSamples(sender As Object, e As WaveInEventArgs)
    End Sub

    Public Sub BroadcastData(buffer As Byte(), count As Integer)
    End Sub
End Class

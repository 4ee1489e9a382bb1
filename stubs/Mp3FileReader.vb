' Stand-in for NAudio's Mp3FileReader (ACM MP3 decoding): decodes MP3 with NLayer (NuGet) and
' gives 32-bit IEEE float samples; Length and Position count those float bytes.
Namespace NAudio.Wave
    Public Class Mp3FileReader
        Inherits WaveStream

        Private ReadOnly _mpeg As NLayer.MpegFile
        Private ReadOnly _format As WaveFormat

        Public Sub New(mp3FileName As String)
            _mpeg = New NLayer.MpegFile(mp3FileName)
            ' NAudio's own Mp3FileReader gives 16-bit PCM, while this one gives float, so callers
            ' see four bytes per sample instead of two.
            _format = WaveFormat.CreateIeeeFloatWaveFormat(_mpeg.SampleRate, _mpeg.Channels)
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return _format
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return _mpeg.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return _mpeg.Position
            End Get
            Set(value As Long)
                _mpeg.Position = value - value Mod _format.BlockAlign
            End Set
        End Property

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Return _mpeg.ReadSamples(buffer, offset, count)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _mpeg.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace

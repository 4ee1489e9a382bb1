' Stand-in for NAudio's AudioFileReader (umbrella package, Windows codecs): opens any file the
' MediaFoundationReader stand-in can (chosen by content) and gives 32-bit IEEE float samples
' through NAudio.Core's ToSampleProvider; Length and Position count those float bytes.
Namespace NAudio.Wave
    Public Class AudioFileReader
        Inherits WaveStream
        Implements ISampleProvider

        Private ReadOnly _reader As WaveStream
        Private ReadOnly _samples As ISampleProvider
        Private ReadOnly _format As WaveFormat
        Private _floats As Single() = New Single() {}

        Public Sub New(fileName As String)
            _reader = New MediaFoundationReader(fileName)
            ' Samples come straight from ToSampleProvider with no gain stage; NAudio's
            ' AudioFileReader reads through a SampleChannel and has a Volume property that scales
            ' them, which this stub leaves out.
            _samples = _reader.ToSampleProvider()
            _format = WaveFormat.CreateIeeeFloatWaveFormat(_reader.WaveFormat.SampleRate, _reader.WaveFormat.Channels)
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return _format
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return (_reader.Length \ _reader.WaveFormat.BlockAlign) * _format.BlockAlign
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return (_reader.Position \ _reader.WaveFormat.BlockAlign) * _format.BlockAlign
            End Get
            Set(value As Long)
                _reader.Position = (value \ _format.BlockAlign) * _reader.WaveFormat.BlockAlign
            End Set
        End Property

        Public Overloads Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Return _samples.Read(buffer, offset, count)
        End Function

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            If _floats.Length < count \ 4 Then _floats = New Single(count \ 4 - 1) {}
            Dim n As Integer = Read(_floats, 0, count \ 4)
            System.Buffer.BlockCopy(_floats, 0, buffer, offset, n * 4)
            Return n * 4
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _reader.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace

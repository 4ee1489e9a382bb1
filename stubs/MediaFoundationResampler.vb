' Stand-in for NAudio's MediaFoundationResampler (Windows Media Foundation): converts any PCM or
' IEEE float stream to the requested format by handing on to NAudio.Core's sample providers
' (ToSampleProvider, channel change, WdlResamplingSampleProvider, SampleToWaveProvider16/24).
' When the source ends Read returns less than asked, then 0; nothing is padded.
Namespace NAudio.Wave
    Public Class MediaFoundationResampler
        Implements IWaveProvider

        Private ReadOnly _format As WaveFormat
        Private ReadOnly _output As IWaveProvider

        Public Sub New(sourceProvider As IWaveProvider, outputFormat As WaveFormat)
            Dim samples As ISampleProvider = sourceProvider.ToSampleProvider()
            If samples.WaveFormat.Channels = 2 AndAlso outputFormat.Channels = 1 Then samples = New StereoToMonoSampleProvider(samples)
            If samples.WaveFormat.SampleRate <> outputFormat.SampleRate Then samples = New WdlResamplingSampleProvider(samples, outputFormat.SampleRate)
            If samples.WaveFormat.Channels = 1 AndAlso outputFormat.Channels = 2 Then samples = New MonoToStereoSampleProvider(samples)
            If samples.WaveFormat.Channels <> outputFormat.Channels Then
                Throw New NotSupportedException($"Cannot convert {samples.WaveFormat.Channels} channels to {outputFormat.Channels}")
            End If
            If outputFormat.Encoding = WaveFormatEncoding.IeeeFloat AndAlso outputFormat.BitsPerSample = 32 Then
                _output = New SampleToWaveProvider(samples)
            ElseIf outputFormat.Encoding = WaveFormatEncoding.Pcm AndAlso outputFormat.BitsPerSample = 16 Then
                _output = New SampleToWaveProvider16(samples)
            ElseIf outputFormat.Encoding = WaveFormatEncoding.Pcm AndAlso outputFormat.BitsPerSample = 24 Then
                _output = New SampleToWaveProvider24(samples)
            Else
                Throw New NotSupportedException("Cannot convert to " & outputFormat.ToString())
            End If
            _format = outputFormat
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return _format
            End Get
        End Property

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            ' Fill as much as the source gives, so a short result means the source has ended.
            Dim total As Integer = 0
            Do While total < count
                Dim n As Integer = _output.Read(buffer, offset + total, count - total)
                If n <= 0 Then Exit Do
                total += n
            Loop
            Return total
        End Function
    End Class
End Namespace

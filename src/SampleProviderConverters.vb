' Chooses an NAudio converter that turns a byte-based wave provider into a float sample provider,
' based on the source's encoding and bit depth. PCM at 8, 16, 24 or 32 bits gets the matching
' converter, and any other PCM depth throws InvalidOperationException.
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Module SampleProviderConverters
    Public Function ConvertWaveProviderIntoSampleProvider(waveProvider As IWaveProvider) As ISampleProvider
        Dim sampleProvider As ISampleProvider
        If waveProvider.WaveFormat.Encoding = WaveFormatEncoding.Pcm Then
            If waveProvider.WaveFormat.BitsPerSample = 8 Then
                sampleProvider = New Pcm8BitToSampleProvider(waveProvider)
            ElseIf waveProvider.WaveFormat.BitsPerSample = 16 Then
                sampleProvider = New Pcm16BitToSampleProvider(waveProvider)
            ElseIf waveProvider.WaveFormat.BitsPerSample = 24 Then
                sampleProvider = New Pcm24BitToSampleProvider(waveProvider)
            ElseIf waveProvider.WaveFormat.BitsPerSample = 32 Then
                sampleProvider = New Pcm32BitToSampleProvider(waveProvider)
            Else
                Throw New InvalidOperationException("Unsupported bit depth")
            End If
        ElseIf waveProvider.WaveFormat.Encoding = WaveFormatEncoding.IeeeFloat Then
            ' For IEEE float input, 64-bit audio needs its own converter.
            If waveProvider.WaveFormat.BitsPerSample = 64 Then
                sampleProvider = New WaveToSampleProvider64(waveProvider)
            Else
                ' Every other float width, including the common 32-bit one, takes this path.
                sampleProvider = New WaveToSampleProvider(waveProvider)
            End If
        Else
            ' Encodings that are neither PCM nor IEEE float are rejected here.
            Throw New ArgumentException("Unsupported source encoding")
        End If
        Return sampleProvider
    End Function
End Module

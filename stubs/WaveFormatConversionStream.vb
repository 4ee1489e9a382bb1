' Stand-in for NAudio's WaveFormatConversionStream (ACM codecs): PCM passes through; extensible
' PCM or float WAV (24-bit, multichannel) is relabelled with the plain format; A-law and mu-law
' are decoded to 16-bit PCM in memory with NAudio.Core's decoders (the source is then disposed,
' as the real stream owns it); anything else is refused with NotSupportedException.
Namespace NAudio.Wave
    Public NotInheritable Class WaveFormatConversionStream
        Private Sub New()
        End Sub

        Public Shared Function CreatePcmStream(sourceStream As WaveStream) As WaveStream
            Dim format As WaveFormat = sourceStream.WaveFormat
            If format.Encoding = WaveFormatEncoding.Pcm Then Return sourceStream
            If format.Encoding = WaveFormatEncoding.Extensible Then
                ' The sub-format GUID starts at byte 6 of the extra data; its first field is 1 for
                ' PCM and 3 for IEEE float.
                Dim extra As Byte() = TryCast(format, WaveFormatExtraData)?.ExtraData
                Dim subFormat As Integer = If(extra IsNot Nothing AndAlso extra.Length >= 10, BitConverter.ToInt32(extra, 6), 0)
                If subFormat = 1 Then Return New Relabelled(sourceStream, New WaveFormat(format.SampleRate, format.BitsPerSample, format.Channels))
                If subFormat = 3 AndAlso format.BitsPerSample = 32 Then
                    Return New Relabelled(sourceStream, WaveFormat.CreateIeeeFloatWaveFormat(format.SampleRate, format.Channels))
                End If
            End If
            Dim decode As Func(Of Byte, Short)
            If format.Encoding = WaveFormatEncoding.ALaw Then
                decode = AddressOf NAudio.Codecs.ALawDecoder.ALawToLinearSample
            ElseIf format.Encoding = WaveFormatEncoding.MuLaw Then
                decode = AddressOf NAudio.Codecs.MuLawDecoder.MuLawToLinearSample
            Else
                Throw New NotSupportedException("No codec here for " & format.Encoding.ToString())
            End If
            ' Decode the whole stream into memory: one 8-bit code gives one 16-bit sample.
            Dim pcm As New MemoryStream()
            Dim buffer(4095) As Byte
            Dim n As Integer = sourceStream.Read(buffer, 0, buffer.Length)
            Do While n > 0
                For i As Integer = 0 To n - 1
                    Dim sample As Short = decode(buffer(i))
                    pcm.WriteByte(CByte(sample And &HFF))
                    pcm.WriteByte(CByte((sample >> 8) And &HFF))
                Next
                n = sourceStream.Read(buffer, 0, buffer.Length)
            Loop
            sourceStream.Dispose() ' fully decoded: the returned stream owns the data, as ACM's owned its source
            pcm.Position = 0
            Return New RawSourceWaveStream(pcm, New WaveFormat(format.SampleRate, 16, format.Channels))
        End Function

        ' The source's bytes under another WaveFormat; disposing it disposes the source.
        Private NotInheritable Class Relabelled
            Inherits RawSourceWaveStream
            Private ReadOnly _source As WaveStream

            Public Sub New(source As WaveStream, format As WaveFormat)
                MyBase.New(source, format)
                _source = source
            End Sub

            Protected Overrides Sub Dispose(disposing As Boolean)
                If disposing Then _source.Dispose()
                MyBase.Dispose(disposing)
            End Sub
        End Class
    End Class
End Namespace

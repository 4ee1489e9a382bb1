' Stand-in for ccsAsio's Convertors (not served by any registry): sample format conversion.
Namespace ccsAsio
    Public NotInheritable Class Convertors
        Private Sub New()
        End Sub

        ''' <summary>Converts count bytes of 32-bit float samples, read from source(offset), to 16-bit
        ''' little-endian PCM written from dest(0) (count / 2 bytes), clipping to -1..1.</summary>
        Public Shared Sub FloattoWave16(source As Byte(), dest As Byte(), offset As Integer, count As Integer)
            For i As Integer = 0 To count \ 4 - 1
                Dim value As Single = Math.Max(-1.0F, Math.Min(1.0F, BitConverter.ToSingle(source, offset + i * 4)))
                Dim sample As Short = CShort(Math.Round(value * 32767.0F))
                dest(i * 2) = CByte(sample And &HFF)
                dest(i * 2 + 1) = CByte((sample >> 8) And &HFF)
            Next
        End Sub
    End Class
End Namespace

' Stand-in for WaveFormRendererLib's MaxPeakProvider (not served by any registry): each peak is
' the smallest and largest sample of the next samplesPerPixel samples of the provider.
Namespace WaveFormRendererLib
    Public Class MaxPeakProvider
        Private _provider As NAudio.Wave.ISampleProvider
        Private _buffer As Single()

        Public Sub Init(provider As NAudio.Wave.ISampleProvider, samplesPerPixel As Integer)
            _provider = provider
            _buffer = New Single(samplesPerPixel - 1) {}
        End Sub

        ''' <summary>Min and max of the next samplesPerPixel samples; 0/0 when nothing is left.</summary>
        Public Function GetNextPeak() As PeakInfo
            Dim total As Integer = 0
            Do While total < _buffer.Length
                Dim n As Integer = _provider.Read(_buffer, total, _buffer.Length - total)
                If n <= 0 Then Exit Do
                total += n
            Loop
            If total = 0 Then Return New PeakInfo(0, 0)
            Dim min As Single = _buffer(0), max As Single = _buffer(0)
            For i As Integer = 1 To total - 1
                min = Math.Min(min, _buffer(i))
                max = Math.Max(max, _buffer(i))
            Next
            Return New PeakInfo(min, max)
        End Function
    End Class
End Namespace

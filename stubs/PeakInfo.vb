' Stand-in for WaveFormRendererLib's PeakInfo (not served by any registry): one min/max pair.
Namespace WaveFormRendererLib
    Public Class PeakInfo
        Public Sub New(min As Single, max As Single)
            Me.Min = min
            Me.Max = max
        End Sub

        Public ReadOnly Property Min As Single
        Public ReadOnly Property Max As Single
    End Class
End Namespace

Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
''' <summary>
''' Sample source tagged with the kind of input, so mixer code can tell identifiers, assets and the
''' main input apart.
''' </summary>
Public Class mixerInput
    Implements ISampleProvider
    Public Enum inputType
        id
        asset
        seguedasset
        maininput
    End Enum
    Public assettype As inputType
    Private _waveformat As WaveFormat
    Public _sampleprovider As ISampleProvider
    Public Sub New(provider As ISampleProvider, input_type As inputType)
        _sampleprovider = provider
        _waveformat = provider.WaveFormat
        assettype = input_type
    End Sub

    Public Sub New(mixerInput As IWaveProvider, input_type As inputType)
        _sampleprovider = ConvertWaveProviderIntoSampleProvider(mixerInput)
        ' This format comes from the wave source, not the converted provider. WaveFormat reports
        ' the source encoding while Read returns float samples.
        _waveformat = mixerInput.WaveFormat
        assettype = input_type
    End Sub
    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _waveformat
        End Get
    End Property

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Return _sampleprovider.Read(buffer, offset, count)
    End Function
End Class

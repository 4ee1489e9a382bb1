' Wraps an audio source as a float sample provider tagged with an inputType. Read forwards
' straight to the wrapped provider, and WaveFormat reports that provider's format.
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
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
    ''' <summary>
    ''' A sample provider is used as given, with no format conversion.
    ''' </summary>
    Public Sub New(provider As ISampleProvider, input_type As inputType)
        _sampleprovider = provider
        _waveformat = provider.WaveFormat
        assettype = input_type
    End Sub

    ''' <summary>
    ''' Construction fails for any encoding or bit depth that ConvertWaveProviderIntoSampleProvider
    ''' rejects.
    ''' </summary>
    Public Sub New(mixerInput As IWaveProvider, input_type As inputType)
        _sampleprovider = ConvertWaveProviderIntoSampleProvider(mixerInput)
        ' The format comes from the converted provider, so WaveFormat reports the float samples
        ' that Read returns.
        _waveformat = _sampleprovider.WaveFormat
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

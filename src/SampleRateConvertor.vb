' Resamples a wave provider to a given output format using NAudio's Media Foundation resampler,
' and tags each instance with a caller-supplied type string.
Imports System
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports System.Management

Public Class SampleRateConvertor
    Inherits MediaFoundationResampler
    Public type As String
    Public Sub New(sourceprovider As IWaveProvider, outputformat As WaveFormat, type As String)
        MyBase.New(sourceprovider, outputformat)
        Me.type = type
    End Sub


End Class

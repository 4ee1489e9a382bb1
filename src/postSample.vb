' Wraps a sample provider and reports that provider's wave format as its own. The source is fixed
' in the constructor and cannot be changed afterwards.
Imports NAudio.Wave

Public Class PostSample
    Implements ISampleProvider
    Private ReadOnly sourceProvider As ISampleProvider
    Public Sub New(sourceProvider As ISampleProvider)
        Me.sourceProvider = sourceProvider
    End Sub

    Private ReadOnly sourceReadBuffer() As Single

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return sourceProvider.WaveFormat
        End Get
    End Property


    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Throw New NotImplementedException
    End Function
End Class

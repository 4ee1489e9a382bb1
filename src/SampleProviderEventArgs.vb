' Carries an ISampleProvider as event data; the constructor stores it in the sample field, which
' the SampleProvider property returns.
Imports NAudio.Wave

Public Class SampleProviderEventArgs
    Inherits EventArgs
    Public sample As ISampleProvider
    Public Sub New(sampleProvider As ISampleProvider)
        Me.sample = sampleProvider
    End Sub
    Public Property SampleProvider As ISampleProvider
        Get
            Return sample
        End Get
        Set(value As ISampleProvider)

        End Set
    End Property
End Class

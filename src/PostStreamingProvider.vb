Imports NAudio.Wave

''' <summary>
''' Provides a way to send input/output to multiple destinations
''' </summary>
Public Class PostStreamingProvider
    Implements IWaveProvider
    Public Event DataAvailable(sender As Object, e As WaveInEventArgs)
    Private ReadOnly sourceProvider As IWaveProvider

    Public Sub New(sourceProvider As IWaveProvider)
        Me.sourceProvider = sourceProvider
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return sourceProvider.WaveFormat
        End Get
    End Property


    ''' <summary>
    ''' Passes data through unchanged and raises the event on the reading thread, so a slow handler
    ''' stalls the reader.
    ''' </summary>
    Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Dim bytesRead As Integer = sourceProvider.Read(buffer, offset, count)
        ' Raise the DataAvailable event with the bytes read, starting at offset
        RaiseEvent DataAvailable(Me, New WaveInEventArgs(If(offset = 0, buffer, buffer.Skip(offset).ToArray()), bytesRead))

        Return bytesRead
    End Function
End Class

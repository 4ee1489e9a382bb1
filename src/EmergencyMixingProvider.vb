Imports NAudio.Wave

''' <summary>
''' Sums its inputs. Read always fills the whole request, with silence where no input has data, so
''' the output never stops. An input that returns less than asked has ended: it is removed and
''' MixerInputEnded is raised with it. Inputs may be added and removed from other threads.
''' </summary>
Public Class EmergencyMixingProvider
    Implements ISampleProvider

    Private ReadOnly _inputs As New List(Of ISampleProvider)
    Private ReadOnly _waveFormat As WaveFormat
    Private _sourceBuffer As Single() = New Single(-1) {}
    Public Event MixerInputEnded As EventHandler(Of SampleProviderEventArgs)

    Public Sub New(waveFormat As WaveFormat)
        _waveFormat = waveFormat
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _waveFormat
        End Get
    End Property

    ''' <summary>
    ''' A copy, so callers can walk it while inputs change.
    ''' </summary>
    Public ReadOnly Property MixerInputs As IEnumerable(Of ISampleProvider)
        Get
            SyncLock _inputs
                Return New List(Of ISampleProvider)(_inputs)
            End SyncLock
        End Get
    End Property

    Public Sub AddMixerInput(input As ISampleProvider)
        SyncLock _inputs
            _inputs.Add(input)
        End SyncLock
    End Sub

    Public Sub RemoveMixerInput(input As ISampleProvider)
        SyncLock _inputs
            _inputs.Remove(input)
        End SyncLock
    End Sub

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim ended As New List(Of ISampleProvider)
        Array.Clear(buffer, offset, count)
        SyncLock _inputs
            If _sourceBuffer.Length < count Then _sourceBuffer = New Single(count - 1) {}
            For Each source In _inputs.ToArray()
                Dim samplesRead As Integer = source.Read(_sourceBuffer, 0, count)
                For n = 0 To samplesRead - 1
                    buffer(offset + n) += _sourceBuffer(n)
                Next
                If samplesRead < count Then
                    _inputs.Remove(source)
                    ended.Add(source)
                End If
            Next
        End SyncLock
        For Each source In ended
            RaiseEvent MixerInputEnded(Me, New SampleProviderEventArgs(source))
        Next
        Return count
    End Function
End Class

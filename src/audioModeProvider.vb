' Passes samples through from a source provider while mode is True, and writes silence while it is
' False, keeping the source's wave format.
Imports NAudio.Wave

Public Class audioModeProvider
    Implements ISampleProvider
    Public _waveformat As WaveFormat

    Public mode As Boolean = True

    Public source As ISampleProvider

    Public Sub New(source As ISampleProvider)
        Me.source = source
        Me._waveformat = source.WaveFormat
    End Sub

    Private ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat

        Get
            Return _waveformat
        End Get
    End Property

    Public Function Read(buffer() As Single, ByVal offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim total As Integer = 0

        ' mode is read once per Read call, so a switch takes effect from the next buffer the
        ' player requests.
        If mode Then
            total = Me.source.Read(buffer, offset, count)
        Else
            For i = 0 To count - 1
                buffer(offset + i) = 0.0
            Next
            ' In silent mode the full count is reported as filled, so the stream keeps running
            ' instead of ending while it is muted.
            total = count
        End If

        Return total
    End Function

End Class

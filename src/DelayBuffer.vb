' Buffers raw audio bytes in a ring and serves them back as an NAudio wave provider, with a way to
' skip ahead while keeping a short tail. Producers push bytes through AddSamples, which creates
' the ring on first use. The playback pipeline pulls them through Read, which can pad shortfalls
' with silence. DumpTime drops buffered audio but leaves about _msoffset milliseconds behind, so
' it must run after the ring exists.
Imports NAudio.Wave
Imports System.Security.Cryptography
Public Class DelayBuffer
    Implements IWaveProvider

    Public Event BufferEmpty()
    Public Event BufferNotEmpty()
    Private circularBuffer As NAudio.Utils.CircularBuffer

    Private ReadOnly waveFormat As WaveFormat

    Public Sub New(waveFormat As WaveFormat, Optional msoffset As Integer = 200)
        Me.waveFormat = waveFormat
        ' Five seconds at the stream's byte rate; for example, 176,400 bytes per second gives
        ' 882,000 bytes. The ring is sized from this only on the first AddSamples, so later
        ' changes do not resize it.
        BufferLength = waveFormat.AverageBytesPerSecond * 5
        ReadFully = True
        _msoffset = msoffset
    End Sub


    Private isEmpty As Boolean = True

    ''' <summary>
    ''' Milliseconds of audio that DumpTime keeps in the ring.
    ''' </summary>
    Private _msoffset As Integer = 200
    Public Property ReadFully As Boolean

    Public Property BufferLength As Integer

    Public Property BufferDuration As TimeSpan
        Get
            Return TimeSpan.FromSeconds(CDbl(BufferLength) / waveFormat.AverageBytesPerSecond)
        End Get
        Set(value As TimeSpan)
            BufferLength = CInt(value.TotalSeconds * waveFormat.AverageBytesPerSecond)
        End Set
    End Property

    Public Property DiscardOnBufferOverflow As Boolean

    Public ReadOnly Property BufferedBytes As Integer
        Get
            If circularBuffer IsNot Nothing Then
                Return circularBuffer.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property BufferedDuration As TimeSpan
        Get
            Return TimeSpan.FromSeconds(CDbl(BufferedBytes) / waveFormat.AverageBytesPerSecond)
        End Get
    End Property

    Public Sub AddSamples(buffer As Byte(), offset As Integer, count As Integer)
        If circularBuffer Is Nothing Then
            circularBuffer = New NAudio.Utils.CircularBuffer(BufferLength)
        End If
        ' Write stores only what fits, so on overflow the leading bytes are kept even when the
        ' exception below is thrown.
        Dim written As Integer = circularBuffer.Write(buffer, offset, count)
        If written < count AndAlso Not DiscardOnBufferOverflow Then
            Throw New InvalidOperationException("Buffer full")
        End If

    End Sub

    ''' <summary>
    ''' Needs AddSamples to have run first, because the ring is only created there; byte rates come
    ''' from the waveformat argument, not the field.
    ''' </summary>
    Public Sub DumpTime(waveformat As WaveFormat, _timems As Integer, _sizems As Integer)
        '200ms
        Dim msoffset As Integer = CInt(waveformat.AverageBytesPerSecond / 1000 * _msoffset)
        Dim toadv As Integer = CInt(_timems * (waveformat.AverageBytesPerSecond / 1000))
        Dim circularcount As Integer = circularBuffer.Count

        ' If no more than the requested span is buffered, or the request equals _sizems,
        ' everything except the kept tail is skipped; Math.Max stops a negative advance when less
        ' than the tail is present.
        If circularcount <= toadv Then
            circularBuffer.Advance(Math.Max(0, circularcount - msoffset))
        Else
            If _timems = _sizems Then
                circularBuffer.Advance(Math.Max(0, circularcount - msoffset))
            Else
                ' For example, with 1,000 ms requested, 500,000 bytes buffered and _sizems not
                ' 1,000, this advances 176,400 − 35,280 = 141,120 bytes.
                circularBuffer.Advance(Math.Max(0, CInt(_timems * (waveformat.AverageBytesPerSecond / 1000) - msoffset)))
            End If

        End If
    End Sub

    Public Sub ClearBuffer()
        If circularBuffer IsNot Nothing Then
            circularBuffer.Reset()
        End If
    End Sub

    Private ReadOnly Property IWaveProvider_WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return waveFormat
        End Get
    End Property

    ''' <summary>
    ''' Returns whatever the ring yields. With ReadFully, the unfilled remainder is zeroed and count
    ''' is reported, so the consumer sees silence instead of the end of the stream.
    ''' </summary>
    Private Function IWaveProvider_Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Dim read As Integer = 0
        Dim empty As Boolean = True
        If circularBuffer IsNot Nothing Then
            read = circularBuffer.Read(buffer, offset, count)
            empty = False

        End If
        If ReadFully AndAlso read < count Then
            Array.Clear(buffer, offset + read, count - read)
            read = count
            empty = True
        End If
        isEmpty = empty
        Return read
    End Function
End Class

' Plays one audio file through NAudio, exposing it both as a 32-bit float WaveStream and as an
' ISampleProvider. Callers construct it with a player name, call CreateReaderStream to open a
' decoder chosen by file extension and load segue and marker positions from a same-named .json
' sidecar, then call Start to build the SampleChannel and FadeInOutSampleProvider chain. Only
' after Start do reads, Position, WaveFormat and Volume work. Each read pulls samples through the
' fade provider under a shared lock, then compares the reader's source-byte position with the
' segue and marker positions to raise Segue, which also starts a 3-second fade-out, or MarkerID
' once per crossing.
Imports System.IO
Imports log4net
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Text
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq


''' <summary>
''' Callers see float bytes, four per sample per channel, while readerStream counts decoded source
''' bytes, so Length and Position convert between the two through SourceToDest and DestToSource.
''' </summary>
Public Class EmergencyFilePlayer
    Inherits WaveStream
    Implements IDisposable
    Implements ISampleProvider


    ' Attributes
    Public fadeinout As FadeInOutSampleProvider
    ''' <summary>
    ''' The decoded file; its Position, in source bytes, is what the segue and marker checks compare
    ''' against.
    ''' </summary>
    Private readerStream As WaveStream
    Public sampleChannel As SampleChannel

    ''' <summary>
    ''' Both frame sizes are set in Start, and the two conversion helpers divide by them.
    ''' </summary>
    Public destBytesPerSample As Integer
    Public sourceBytesPerSample As Integer
    Private _length As Long
    ''' <summary>
    ''' Shared by both Read paths and the Position setter, so a seek never lands in the middle of a
    ''' read.
    ''' </summary>
    Private ReadOnly lockObject As New Object()
    Private _playername As String = ""
    Private _FileName As String

    Private disposed As Boolean = False

    Public Event PlayBackStopped()

    Public Event MarkerID(asset As String)

    Public Event Segue()


    ''' <summary>
    ''' Source-byte positions taken from the sidecar; 0 switches the check off.
    ''' </summary>
    Public _markerid As Integer = 0
    Public _segue As Integer = 0
    Public _totalBytes As Integer = 0
    ''' <summary>
    ''' A debounce flag is set when its position is crossed so the event fires once, and cleared
    ''' when the position falls back below it, for example after a seek, so it can fire again.
    ''' </summary>
    Public _segueDebounce As Boolean = False
    Public _MarkeridDebounce As Boolean = False
    ''' <summary>
    ''' Passed as the argument of MarkerID.
    ''' </summary>
    Public _markerasset As String = ""

    ''' <summary>
    ''' Set by the first short read and never cleared in this class.
    ''' </summary>
    Public endOfFile As Boolean = False

    ''' <summary>
    ''' Set when the segue fade begins; from then on MarkerID is no longer raised.
    ''' </summary>
    Public hasStartedFade As Boolean = False

    ' Constructor
    Public Sub New(playername As String)
        ' Initialize any necessary resources here
        _playername = playername
    End Sub

    ' Begin play
    Public Sub Start()

        logger.Info(_playername & " - Starting EmergencyFilePlayer")


        Me.sourceBytesPerSample = CInt(readerStream.WaveFormat.BitsPerSample / 8 * readerStream.WaveFormat.Channels)
        sampleChannel = New SampleChannel(readerStream, False)
        fadeinout = New FadeInOutSampleProvider(sampleChannel)
        Me.destBytesPerSample = 4 * sampleChannel.WaveFormat.Channels
        ' With those sizes, a 1,000,000-byte source reports a Length of 8 * (1,000,000 / 4) =
        ' 2,000,000 bytes.
        Me._length = SourceToDest(Me.readerStream.Length)

        logger.Debug(String.Format("{0} - {1} - Bytes per sample (src): {2}, (dest): {3}",
        _playername, FileName, sourceBytesPerSample, destBytesPerSample))
        logger.Info(String.Format("{0} - {1} - Total length after conversion: {2} bytes",
            _playername, FileName, _length))

    End Sub

    ' Create ReaderStream according to file type
    Public Function CreateReaderStream(fileName As String) As Boolean
        ' Stored before the Try so FileName still reports the file if opening fails.
        _FileName = fileName
        Try
            logger.Info(String.Format("{0} Creating reader stream for file: {1}", _playername, fileName))

            If fileName.EndsWith(".wav", StringComparison.OrdinalIgnoreCase) Then
                logger.Debug(_playername & " - Using WaveFileReader")
                Me.readerStream = New WaveFileReader(fileName)
                ' Compressed WAV data is decoded to PCM, and the block-align reduction stream lets
                ' reads and seeks use arbitrary positions on the converted stream.
                If Me.readerStream.WaveFormat.Encoding <> WaveFormatEncoding.Pcm AndAlso Me.readerStream.WaveFormat.Encoding <> WaveFormatEncoding.IeeeFloat Then
                    logger.Debug(_playername & " - Converting non-PCM/Float WAV to PCM")
                    Me.readerStream = WaveFormatConversionStream.CreatePcmStream(Me.readerStream)
                    Me.readerStream = New BlockAlignReductionStream(Me.readerStream)
                End If
            ElseIf fileName.EndsWith(".mp3", StringComparison.OrdinalIgnoreCase) Then
                logger.Debug(_playername & " - Using Mp3FileReader")
                Me.readerStream = New Mp3FileReader(fileName)
            ElseIf fileName.EndsWith(".aiff", StringComparison.OrdinalIgnoreCase) OrElse fileName.EndsWith(".aif", StringComparison.OrdinalIgnoreCase) Then
                logger.Debug(_playername & " - Using AiffFileReader")
                Me.readerStream = New AiffFileReader(fileName)
            Else
                logger.Debug(_playername & " - Using MediaFoundationReader")
                ' Any other extension goes to Media Foundation.
                Me.readerStream = New MediaFoundationReader(fileName)
            End If

            ' Log initial stream length
            _totalBytes = CInt(Me.readerStream.Length)
            logger.Info(String.Format("{0} - Reader stream length: {1} bytes", _playername, _totalBytes))

            ' For example, song.mp3 becomes song.json, and a name with no dot simply has .json
            ' appended.
            Dim l As Integer = fileName.LastIndexOf(".")
            Dim jsonFilename As String = If(l < 0, fileName, Left(fileName, l)) + ".json"
            ' The sidecar's segue and markerid are source-byte positions; empty or missing leaves 0 (off).
            If File.Exists(jsonFilename) Then
                Dim sidecar As JObject = JObject.Parse(File.ReadAllText(jsonFilename))
                Integer.TryParse(CStr(sidecar("segue")), _segue)
                Integer.TryParse(CStr(sidecar("markerid")), _markerid)
            End If

        Catch ex As Exception
            logger.Error(String.Format("{0} - CreateReaderStream failed for file '{1}': {2}",
        _playername, fileName, ex))
            ' Any exception, including a malformed sidecar, is logged and reported as False
            ' instead of being thrown.
            Return False

        End Try

        Return True
    End Function

    ' Get filename
    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get

    End Property

    ' Get WaveFormat
    Public Overrides ReadOnly Property WaveFormat() As WaveFormat
        Get
            ' Depends on Start having created sampleChannel.
            Return sampleChannel.WaveFormat
        End Get
    End Property

    ' Get length  
    Public Overrides ReadOnly Property Length() As Long
        Get
            Return _length
        End Get
    End Property

    ' Get Position
    Public Overrides Property Position() As Long
        Get
            Return SourceToDest(Me.readerStream.Position)
        End Get

        Set(ByVal value As Long)
            SyncLock lockObject
                ' With 4 source and 8 float bytes per frame, a requested position of 800 seeks the
                ' reader to 4 * (800 / 8) = 400.
                Me.readerStream.Position = DestToSource(value)
            End SyncLock
        End Set 
    End Property

    ' Main Read Method
    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        ' WaveBuffer lets the byte array be used as floats, so byte offset and count are divided
        ' by 4 and the sample count returned is multiplied back to bytes.
        Dim waveBuffer As New WaveBuffer(buffer)
        Dim samplesRequired As Integer = CInt(count / 4)
        Return ISampleProvider_Read(waveBuffer.FloatBuffer, CInt(offset / 4), samplesRequired) * 4
    End Function

    Public Function ISampleProvider_Read(ByVal buffer() As Single, ByVal offset As Integer, ByVal count As Integer) As Integer Implements ISampleProvider.Read
        SyncLock lockObject
            ' This read advances readerStream, so the checks below see the position after the data
            ' just returned.
            Dim samplesRead As Integer = Me.fadeinout.Read(buffer, offset, count)

            If Me.readerStream.Position >= _segue And _segue <> 0 Then
                If Not _segueDebounce Then
                    logger.Info(_playername & " - Triggering Segue event and fade out")
                    _segueDebounce = True
                    RaiseEvent Segue()
                    ' The fade length is in milliseconds.
                    fadeinout.BeginFadeOut(3000)
                    hasStartedFade = True
                End If
            Else
                If _segueDebounce Then
                    _segueDebounce = False
                End If
            End If

            ' The debounce flag is set even when the event is skipped because a fade has started,
            ' so the skipped marker does not fire later in this pass.
            If Me.readerStream.Position >= _markerid And _markerid <> 0 Then
                If Not _MarkeridDebounce Then
                    logger.Info(String.Format("{0} - Triggering MarkerID event for asset: {1}", _playername, _markerasset))
                    _MarkeridDebounce = True
                    If Not hasStartedFade Then
                        RaiseEvent MarkerID(_markerasset)
                    End If

                End If
            Else
                If _MarkeridDebounce Then
                    _MarkeridDebounce = False
                End If
            End If

            ' A short read means the source ran out.
            If samplesRead < count Then
                endOfFile = True
            End If
            Return samplesRead
        End SyncLock
    End Function

    ''' <summary>
    ''' Volume is applied in the SampleChannel, before the fade provider.
    ''' </summary>
    Public Property Volume() As Single
        Get
            Return sampleChannel.Volume
        End Get
        Set(ByVal value As Single)
            sampleChannel.Volume = value
        End Set
    End Property

    Private ReadOnly Property ISampleProvider_WaveFormat() As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return sampleChannel.WaveFormat
        End Get
    End Property

    Private Function SourceToDest(ByVal sourceBytes As Long) As Long
        ' Worked case: 400 source bytes at 4 per frame is 100 frames, which gives 8 * 100 = 800
        ' float bytes; the division is done in floating point and rounded by CLng.
        Return CLng(Me.destBytesPerSample * (sourceBytes / Me.sourceBytesPerSample))
    End Function

    Private Function DestToSource(ByVal destBytes As Long) As Long
        Return CLng(Me.sourceBytesPerSample * (destBytes / Me.destBytesPerSample))
    End Function

    ' Dispose
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        logger.Info(_playername & " - Disposing EmergencyFilePlayer")

        ' Dispose managed and unmanaged resources
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposed flag makes repeated calls do nothing; when disposing is False, only the flag is
    ''' set.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Dispose managed resources
                logger.Debug(_playername & "Disposing managed resources")
                If Me.readerStream IsNot Nothing Then
                    Try
                        logger.Debug(_playername & " - Closing reader stream")
                        Me.readerStream.Close()
                    Catch ex As Exception
                        logger.Error(String.Format("{0}  - Error closing readerStream: {1}",
                    _playername, ex))
                    End Try
                    ' Runs even when Close threw, since that error is only logged.
                    Me.readerStream.Dispose()
                    Me.readerStream = Nothing
                End If


                Me.sampleChannel = Nothing
                Me.fadeinout = Nothing
            End If
            Me.disposed = True
            logger.Info(_playername & " - EmergencyFilePlayer disposed successfully")
        End If
    End Sub
    ''' <summary>
    ''' Reads through the fade provider without the segue or marker checks, and without setting
    ''' endOfFile.
    ''' </summary>
    Public Overloads Function Read(ByVal buffer() As Single, ByVal offset As Integer, ByVal count As Integer) As Integer
        SyncLock lockObject
            Return Me.fadeinout.Read(buffer, offset, count)
        End SyncLock

    End Function
End Class
